''' <summary>
''' A date held as separate parts, so a ticket can set it one part at a time as the fields arrive.
''' </summary>
Public Class cDateClass
    Public Property Day As Integer
    Public Property Month As Integer
    Public Property Year As Integer
    Public Property Hour As Integer
    Public Property Minute As Integer
    Public Property Second As Integer
End Class
