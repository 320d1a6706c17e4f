''' <summary>
''' How ShowCustomeMsgBoxJK draws one of its texts (message, title or description).
''' </summary>
Public Class TextStylejk
    Public Property Font As Font
    Public Property ForColor As Color
    Public Property TextAlign As ContentAlignment
End Class
