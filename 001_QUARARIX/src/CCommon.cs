using System;


namespace QUARARIX
{
/// <summary>
/// What the application keeps for one session.
/// </summary>
public class CCommon
{
	public CSession m_session;

public CCommon(bool bPhoneDevice, string sSessionID)
{
	m_session = new CSession(bPhoneDevice, sSessionID);
}

// end of class
}

/// <summary>
/// One session: its device kind and the handle of its controls in the engine.
/// </summary>
public class CSession
{
	public bool m_bPhoneDevice;
	private uint m_pCtrl;

public CSession(bool bPhoneDevice, string sSessionID)
{
	m_bPhoneDevice = bPhoneDevice;
	m_pCtrl = QuararixEngine.Engine.CreateControls(sSessionID);
}

public void GetControls(ref uint pCtrl)
{
	pCtrl = m_pCtrl;
}

public void Release()
{
	QuararixEngine.Engine.ReleaseControls(m_pCtrl);
}

// end of class
}
}
