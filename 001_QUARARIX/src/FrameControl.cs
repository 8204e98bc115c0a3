/*
 * Draws a full-width horizontal divider as a borderless table of one-pixel-high rows, each
 * spanning eight columns and coloured by the "buttonhili" or "buttonshad" CSS class. CreateControl
 * fills the table, and the session's phone-device flag selects one row or two.
 */
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;


namespace QUARARIX
{
public class FrameControl:Table
{
	private Table m_tab;
	private int m_nCtrlID;

public FrameControl()
{
}

// frame between buttons and representation controls
public void CreateControl(int nCtrlID, bool bUpOrDown)
{
	m_tab = this;
	m_nCtrlID = nCtrlID;
	m_tab.Attributes["width"] = "100%";
	m_tab.CellPadding = 0;
	m_tab.CellSpacing = 0;
	m_tab.BorderWidth = 0;

	if (Global.m_cCommon[Global.GetSessionIndex()].m_session.m_bPhoneDevice == true)
	{
		AddFrame(0, 1, bUpOrDown);
	}
	else
	{
		// The two rows get opposite classes to form a bevel: with bUpOrDown true, the top row is
		// "buttonhili" and the bottom row is "buttonshad".
		AddFrame(0, 1, bUpOrDown);
		AddFrame(0, 1, ! bUpOrDown);
	}
}

private void AddFrame(int nWidth, int nHeight, bool bUpOrDown)
{
	TableRow row = new TableRow();
	m_tab.Rows.Add(row);

	TableCell cell = new TableCell();
	row.Cells.Add(cell);

	if (bUpOrDown == false)
		cell.CssClass = "buttonshad";
	else
		cell.CssClass = "buttonhili";
	
	if (nHeight != 0)
		cell.Height = nHeight;
	if (nWidth != 0)
		cell.Width = nWidth;
	
	cell.ColumnSpan = 8;
}

// end of class
}
}
