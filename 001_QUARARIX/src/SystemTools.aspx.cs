using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;


namespace QUARARIX
{
/// <summary>
/// Summary description for SystemTools.
/// </summary>
public class SystemTools:System.Web.UI.Page
{
	protected System.Web.UI.WebControls.LinkButton LinkButton2;
	protected System.Web.UI.WebControls.LinkButton LinkButton1;

private void Page_Load(object sender, System.EventArgs e)
{
}

#region Web Form Designer generated code
override protected void OnInit(EventArgs e)
{
	//
	// CODEGEN: This call is required by the ASP.NET Web Form Designer.
	//
	InitializeComponent();
	base.OnInit(e);
}

/// <summary>
/// Required method for Designer support - do not modify
/// the contents of this method with the code editor.
/// </summary>
private void InitializeComponent()
{
	this.LinkButton1.Click += new System.EventHandler(this.LinkButton1_Click);
	this.LinkButton2.Click += new System.EventHandler(this.LinkButton2_Click);
}
#endregion

/// <summary>
/// Both links send action 1127 to the session's controls, differing only in the fourth argument: 1
/// here for on, 0 for off.
/// </summary>
private void LinkButton1_Click(object sender, System.EventArgs e)
{
	Exec exe = new Exec();

	uint pCtrl = 0;
	// Fills pCtrl with the current session's control handle; pCtrl stays 0 if the call does not
	// set it.
	Global.m_cCommon[Global.GetSessionIndex()].m_session.GetControls(ref pCtrl);

	exe.ExecuteEvent(pCtrl, null, 1127, 1, 0, 0);	// important !!!
}

private void LinkButton2_Click(object sender, System.EventArgs e)
{
	Exec exe = new Exec();

	uint pCtrl = 0;
	Global.m_cCommon[Global.GetSessionIndex()].m_session.GetControls(ref pCtrl);

	exe.ExecuteEvent(pCtrl, null, 1127, 0, 0, 0);	// important !!!
}

// end of class
}
}
