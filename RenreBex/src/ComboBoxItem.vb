''' <summary>
''' One entry of a ComboBox bound through DisplayMember "Name" and ValueMember "Value".
''' </summary>
Public Class ComboBoxItem

    Public Sub New(ByVal sName As String, ByVal nValue As Decimal)
        Name = sName
        Value = nValue
    End Sub

    Public Property Name As String
    Public Property Value As Decimal

End Class
