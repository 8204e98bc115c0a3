Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Public gives no wider reach than Friend here, because the enclosing class is Friend and so
    ''' stays visible only inside this assembly.
    ''' </summary>
    Public WithEvents Button1 As Button
    Public WithEvents TextNumberToDial As TextBox
    Public WithEvents CBCallDirect As CheckBox
    Public WithEvents TextNumberReceived As TextBox
End Class
