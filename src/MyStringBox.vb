''' <summary>
''' A text box for a name (the user inputs' names in frmConfig).
''' </summary>
Public Class MyStringBox
    Inherits TextBox
End Class
