''' <summary>
''' One of the unit's patterns in cmbPatterns, shown by its name.
''' </summary>
Public Class PatternItem
    Public ReadOnly Property Id As String
    Private ReadOnly _name As String

    Public Sub New(id As String, name As String)
        Me.Id = id
        _name = name
    End Sub

    Public Overrides Function ToString() As String
        Return _name
    End Function
End Class
