Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents LabelRecord As System.Windows.Forms.Label
End Class
