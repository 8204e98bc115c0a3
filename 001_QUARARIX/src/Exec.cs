using System;


namespace QUARARIX
{
/// <summary>
/// Hands events to the engine that owns the controls.
/// </summary>
public class Exec
{
public void ExecuteEvent(uint pCtrl, object pData, int nEvent, int nParam1, int nParam2, int nParam3)
{
	QuararixEngine.Engine.ExecuteEvent(pCtrl, pData, nEvent, nParam1, nParam2, nParam3);
}

// end of class
}
}
