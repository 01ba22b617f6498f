Option Compare Text

'數值輸入框
Public Class numBox
    Inherits TextBox
End Class
