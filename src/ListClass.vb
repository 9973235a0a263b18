''' <summary>
''' Rows for list and text parts, in parallel public arrays indexed 0..ListCount. ListCount is the
''' last index, -1 when the list is empty. A ListColor below 0 means the default text colour.
''' </summary>
Public Class ListClass

    Public ListCount As Integer = -1
    Public ListName() As String = New String() {}
    Public ListData() As Integer = New Integer() {}
    Public ListValue() As String = New String() {}
    Public ListValue2() As String = New String() {}
    Public ListValue3() As String = New String() {}
    Public ListValue4() As String = New String() {}
    Public ListColor() As Integer = New Integer() {}

    ''' <summary>
    ''' Appends a row: name is shown, data is what a click on the row returns, value to value4
    ''' are extra columns and color picks the text colour (-1 for the default).
    ''' </summary>
    Public Sub add(ByVal name As String, ByVal data As Integer, Optional ByVal value As String = "", Optional ByVal value2 As String = "", Optional ByVal value3 As String = "", Optional ByVal value4 As String = "", Optional ByVal color As Integer = -1)
        ListCount += 1
        ReDim Preserve ListName(ListCount)
        ReDim Preserve ListData(ListCount)
        ReDim Preserve ListValue(ListCount)
        ReDim Preserve ListValue2(ListCount)
        ReDim Preserve ListValue3(ListCount)
        ReDim Preserve ListValue4(ListCount)
        ReDim Preserve ListColor(ListCount)
        ListName(ListCount) = name
        ListData(ListCount) = data
        ListValue(ListCount) = value
        ListValue2(ListCount) = value2
        ListValue3(ListCount) = value3
        ListValue4(ListCount) = value4
        ListColor(ListCount) = color
    End Sub

End Class
