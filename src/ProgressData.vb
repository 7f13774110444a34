''' <summary>
''' Carries a set of progress values as plain read-write properties, with no validation or logic.
''' </summary>
Public Class ProgressData
    Public Property ProgressAmount As Integer
    Public Property ProgressFileName As String
    Public Property ProgressState As String
    Public Property Speed As Decimal
    Public Property ResidueBytes As Long
    Public Property ResidueTime As String
End Class
