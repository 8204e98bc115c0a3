using System;
using System.Collections.Generic;
using System.Web;
using System.Web.SessionState;


namespace QUARARIX
{
/// <summary>
/// Application class of Global.asax: keeps one CCommon per live session in m_cCommon.
/// </summary>
public class Global:System.Web.HttpApplication
{
	public static List<CCommon> m_cCommon = new List<CCommon>();

// index of the current request's session in m_cCommon
public static int GetSessionIndex()
{
	return (int)HttpContext.Current.Session["nSessionIndex"];
}

protected void Session_Start(Object sender, EventArgs e)
{
	lock (m_cCommon)
	{
		// a freed entry is taken again before the list grows
		int nIndex = m_cCommon.IndexOf(null);
		if (nIndex < 0)
		{
			nIndex = m_cCommon.Count;
			m_cCommon.Add(null);
		}
		m_cCommon[nIndex] = new CCommon(Request.Browser.IsMobileDevice, Session.SessionID);
		Session["nSessionIndex"] = nIndex;
	}
}

protected void Session_End(Object sender, EventArgs e)
{
	lock (m_cCommon)
	{
		int nIndex = (int)Session["nSessionIndex"];
		m_cCommon[nIndex].m_session.Release();
		m_cCommon[nIndex] = null;
	}
}

// end of class
}
}
