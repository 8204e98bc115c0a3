/*
 * Renders a clickable picture-and-caption button as a table with three rows. The top and bottom
 * rows are one-pixel edges spanning three cells, and the middle row holds a one-pixel left edge, a
 * content cell and a right edge. The content cell holds a nested table whose single cell contains
 * an ImageButton followed by a LinkButton, and every setter reaches them by these fixed row, cell
 * and control indexes. CreateControl must run before any other member, because m_tab and m_parent
 * stay null until it does. SetCurState swaps the edge cells' "buttonhili" and "buttonshad" classes
 * to draw the button raised or pushed.
 */
using System;
using System.Drawing;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;


namespace QUARARIX
{
public class PictureControl:Table
{
	private Table m_tab;
	/// <summary>
	/// Holds the most recently added outer row, so AddSubTable can append its content and
	/// right-edge cells to the row that AddFrame has just created.
	/// </summary>
	private TableRow m_row;
	private int m_nCtrlID;
	private PlaceHolder m_parent;
	private bool m_bFlat;
	private bool m_b2State;
	private bool m_bEnable;
	private Color m_cColor;
	/// <summary>
	/// 0 means raised and 1 means pushed, as drawn by SetCurState.
	/// </summary>
	private int m_nPushState;

	private int m_iWidth;
	private int m_iHeight;

public PictureControl()
{
	m_nPushState = 0;
	m_bEnable = false;
}

public void SetVisible(bool bVisible)
{
	m_tab.Visible = bVisible;
}

// very complicated control, contains image hint and border
public void CreateControl(PlaceHolder parent, int nCtrlID, int iWidth, int iHeight, bool bFlat, bool b2State)
{
	m_tab = this;
	m_bFlat = bFlat;
	m_b2State = b2State;
	m_nCtrlID = nCtrlID;
	m_tab.Attributes["width"] = "100%";
	m_tab.CssClass = "B3";
	m_tab.CellPadding = 0;
	m_tab.CellSpacing = 0;
	m_tab.BorderWidth = 0;

	m_iWidth = iWidth;
	m_iHeight = iHeight;

	// The parent's Page is later cast to MainForm to wire click handlers, so a placeholder on any
	// other page type makes that cast throw.
	m_parent = parent;

	// The rows are built in a fixed order, row 0 top edge, row 1 content and row 2 bottom edge,
	// and SetCurState and the setters index Rows[0..2] on this layout.
	AddFrame(0, 1, false, 3);
	AddSubTable();
	AddFrame(0, 1, (bFlat == false) ? true : false, 3);
}

private void AddFrame(int nWidth, int nHeight, bool bShadow, int nSpan)
{
	m_row = new TableRow();
	m_tab.Rows.Add(m_row);

	TableCell cell = new TableCell();
	m_row.Cells.Add(cell);
	if (m_bFlat == false)
	{
		if (bShadow == false)
			cell.CssClass = "buttonshad";
		else
			cell.CssClass = "buttonhili";
	}
	// A span of zero keeps the default of one column, which the left-edge cell of row 1 uses.
	if (nSpan > 0)
		cell.ColumnSpan = nSpan;

	if (nHeight != 0)
	{
		cell.Style["height"] = string.Format("{0}px", nHeight);
	}
	if (nWidth != 0)
	{
		cell.Style["width"] = string.Format("{0}px", nWidth);
	}

	System.Web.UI.WebControls.Image image = new System.Web.UI.WebControls.Image();
	image.ImageUrl = "image/1pixel.gif";
	cell.Controls.Add(image);
}

private void AddSubTable()
{
	// Starts row 1 with its one-pixel-wide left edge, and m_row now points at that row.
	AddFrame(1, 0, false, 0);

	TableCell cell = new TableCell();
	
	if (m_bFlat == false)
	{
		cell.CssClass = "button";
	}
	
	cell.VerticalAlign = VerticalAlign.Middle;
	m_row.Cells.Add(cell);

	// subtable
	Table table = new Table();
	// In this nested table, row 0 cell 0 holds the ImageButton at Controls[0] and the LinkButton
	// at Controls[1], the positions every setter casts to.
	cell.Controls.Add(table);

	cell = new TableCell();
	TableRow row = new TableRow();
	table.Rows.Add(row);
	row.Cells.Add(cell);

	ImageButton imageButton = new ImageButton();
	imageButton.TabIndex = -1;				// so it cannot be put in focus
	
	// For example, nCtrlID 12 gives the child IDs "I12" and "L12".
	imageButton.ID = "I" + m_nCtrlID.ToString();
	imageButton.CssClass = "IB3";
	cell.Controls.Add(imageButton);

	LinkButton linkButton = new LinkButton();

	cell.Wrap = false;
	cell.VerticalAlign = VerticalAlign.Middle;
	cell.HorizontalAlign = HorizontalAlign.Left;
	cell.Controls.Add(linkButton);
	linkButton.Text = "&nbsp;xxx&nbsp;";
	if (m_bFlat == false)
		linkButton.CssClass = "button";
	
	linkButton.ID = "L" + m_nCtrlID.ToString();

	linkButton.Width = m_iWidth;
	linkButton.Height = m_iHeight;

	MainForm frm = (MainForm)(m_parent.Page);
	// Link clicks are always routed to the page handler, while ImageButton clicks are wired only
	// through Enabled.
	linkButton.Click += new EventHandler(frm.PictureControl_Click);

	cell = new TableCell();
	m_row.Cells.Add(cell); 

	if (m_bFlat == false)
		cell.CssClass = "buttonshad";

	System.Web.UI.WebControls.Image image = new System.Web.UI.WebControls.Image();
	image.ImageUrl = "image/1pixel.gif";
	cell.Controls.Add(image);
}

private void SetTextX(String sText)
{
	Table table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
	LinkButton linkButton = (LinkButton)table.Rows[0].Cells[0].Controls[1];

	if (sText.Length == 0)
	{
		table.Rows[0].Cells[0].Visible = false;
	}
	else
	{
		table.Rows[0].Cells[0].Visible = true;

		string sFinalText = sText;
		sFinalText = sFinalText.Replace("&&", "@@@");
		sFinalText = sFinalText.Replace('&', '\0');
		sFinalText = sFinalText.Replace("@@@", "&");

		if (sFinalText != "")
		{
			if (m_bFlat == false)
				linkButton.Text = "&nbsp;" + sFinalText + "&nbsp;";		// nbsp might break
			else
				linkButton.Text = "&nbsp;" + sFinalText + "&nbsp;";		
		}
		else
			linkButton.Text = "";
	}
}

private void SetTextXImgButt(String sImageURL, String sText)
{
	Table table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
	LinkButton linkButton = (LinkButton)table.Rows[0].Cells[0].Controls[1];

	// no text, no image url
	if (sText.Length == 0 && sImageURL.Length == 0)
	{
		table.Rows[0].Cells[0].Visible = false;
	}
	else
	{
		// if has text - write it (make visible)
		if (sText.Length > 0)
		{
			table.Rows[0].Cells[0].Visible = true;

			string sFinalText = sText;
			// A doubled "&&" becomes a literal "&" and any single "&" becomes a NUL character, so
			// "Save && Exit" shows as "Save & Exit".
			sFinalText = sFinalText.Replace("&&", "@@@");
			sFinalText = sFinalText.Replace('&', '\0');
			sFinalText = sFinalText.Replace("@@@", "&");

			if (sFinalText != "")
			{
				// Flat buttons show the bare caption, while raised ones pad it with a non-breaking
				// space on each side.
				if (m_bFlat == true)
					linkButton.Text = sFinalText;
				else
					linkButton.Text = "&nbsp;" + sFinalText + "&nbsp;";
			}
			else
			{
				linkButton.Text = "";
			}

			// if has image url - insert it as image before text
			if (sImageURL.Length > 0)
			{
				// The picture is embedded as inline HTML in the link text, so the caption and the
				// picture render and click as one LinkButton.
				linkButton.Text = "<img src='" + Global.m_cCommon[Global.GetSessionIndex()].m_gen.MakeImageURL(sImageURL) + "' class='IB3' border='0' align='top' />" + linkButton.Text;
			}
		}
	}

	// text and image url - hide image button
	if (sText.Length > 0 && sImageURL.Length > 0)
	{
		ImageButton imageButton = (ImageButton)table.Rows[0].Cells[0].Controls[0];
		imageButton.Visible = false;
		imageButton = null;
	}

	// if no text, only image - hide link button!
	if (sText.Length == 0 && sImageURL.Length > 0)
	{
		linkButton.Visible = false;
	}
}

private void SetURL(string sURL)
{
	Table table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
	ImageButton imageButton = (ImageButton)table.Rows[0].Cells[0].Controls[0];

	// expects file name
	imageButton.ImageUrl = Global.m_cCommon[Global.GetSessionIndex()].m_gen.MakeImageURL(sURL);
}

	// set new ImageText by string "URL,Text"
public void SetText(String sText)
{
	int nIndexOpen;
	int nIndexClose;
	
	// check if tooltip exists
	if ((nIndexOpen = sText.IndexOf("[[")) != -1 && (nIndexClose = sText.IndexOf("]]")) != -1)
	{
		// For example, "pic.gif,Save[[Save file]]" sets the table tooltip to "Save file" and keeps
		// "pic.gif,Save". Anything after "]]" is dropped as well.
		string sTooltip = sText.Substring(nIndexOpen + 2, nIndexClose - nIndexOpen - 2);
		sText = sText.Substring(0, nIndexOpen);

		m_tab.ToolTip = sTooltip;
	}

	int nIndex = sText.IndexOf(',');
	if (nIndex < 0)
	{
		SetURL(sText);									// no comma - set URL only
		SetTextXImgButt(Form.SplitText(sText, 2, 2), "");		// no comma - reset text
	}
	else
	{
		// SplitText part 1 goes to the image URL parameter and part 2 to the caption.
		SetTextXImgButt(Form.SplitText(sText, 1, 2), Form.SplitText(sText, 2, 2));
	}
}

// set new ImageText with specified font
public void SetFont(FontInfo f)
{
	Table table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
	LinkButton linkButton = (LinkButton)table.Rows[0].Cells[0].Controls[1];

	linkButton.Font.CopyFrom(f);
}

public void SetColor(bool bForeColor, Color color)
{
	Table table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
}

public override bool Enabled
{
	set
	{
		Table table;
		LinkButton linkButton;
		ImageButton imageButton;
		bool bOld;			
		MainForm frm = (MainForm)(m_parent.Page);

		table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
		imageButton = (ImageButton)table.Rows[0].Cells[0].Controls[0];
		linkButton = (LinkButton)table.Rows[0].Cells[0].Controls[1];

		// bOld is true when the value is unchanged, so the ImageButton handler is added or removed
		// only on a real transition. Since m_bEnable starts false with no handler, the first set
		// to true attaches it once.
		bOld = (m_bEnable == value);

		m_bEnable = value;
		if (m_bEnable == false)
		{
			linkButton.Enabled = false;
			if (bOld == false)
				imageButton.Click -= new ImageClickEventHandler(frm.PictureImageControl_Click);
		}
		else
		{
			linkButton.Enabled = true;
			if (bOld == false)
				imageButton.Click += new ImageClickEventHandler(frm.PictureImageControl_Click);
		}
	}
	get
	{
		return m_bEnable;
	}
}

public void SetCurState(int nPushState)
{
	// -1 toggles between 0 and 1, and any other value is stored as given, but only 1 draws the
	// pushed look.
	if (nPushState == -1)
		m_nPushState = (m_nPushState == 1) ? 0 : 1;
	else
		m_nPushState = nPushState;

	// set state to control 
	TableCell tc1 = m_tab.Rows[0].Cells[0];
	// tc1 is the top edge, tc4 the left edge, tc2 the right edge and tc3 the bottom edge of the
	// bevel.
	TableCell tc2 = m_tab.Rows[1].Cells[2];
	TableCell tc3 = m_tab.Rows[2].Cells[0];
	TableCell tc4 = m_tab.Rows[1].Cells[0];

	Table table = (Table)m_tab.Rows[1].Cells[1].Controls[0];
	LinkButton linkButton = (LinkButton)table.Rows[0].Cells[0].Controls[1];

	if (m_nPushState == 1)
	{
		// In the pushed state the top and left edges are shaded and the bottom and right edges are
		// highlighted, so the button looks sunken. The else branch reverses this.
		tc1.CssClass = "buttonshad";
		tc4.CssClass = "buttonshad";
		tc3.CssClass = "buttonhili";
		tc2.CssClass = "buttonhili";

		linkButton.Font.Bold = true;
	}
	else
	{
		tc1.CssClass = "buttonhili";
		tc4.CssClass = "buttonhili";
		tc3.CssClass = "buttonshad";
		tc2.CssClass = "buttonshad";

		// Only the raised branch resets the link's class to "button", and it does so on flat
		// controls too.
		linkButton.CssClass = "button";
		linkButton.Font.Bold = false;
	}
}

public int GetCurState()
{
	return m_nPushState;
}

// end of class
}
}
