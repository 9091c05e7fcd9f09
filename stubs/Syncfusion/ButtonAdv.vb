' Stand-in for Syncfusion.Windows.Forms.ButtonAdv (the library's styled button): a plain Button that accepts
' the designer's extra properties.
Namespace Syncfusion.Windows.Forms
    Public Class ButtonAdv
        Inherits Button
        Public Property BeforeTouchSize As Size
        Public Property IsBackStageButton As Boolean
    End Class
End Namespace
