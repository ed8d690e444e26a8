Namespace WELNONOGEN

    ''' <summary>
    ''' Reads and sets the ev variables of a request: ColnEntVar(0) is a Collection keyed by name
    ''' (without regard to case) whose items are {name, value} pairs, as clsXMLMessage fills it.
    ''' </summary>
    Public Class clsWELNONOGEN

        ''' <summary>The value of the ev variable, or "" when there is none.</summary>
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar Is Nothing OrElse ColnEntVar.Length = 0 OrElse ColnEntVar(0) Is Nothing Then Return ""
            If Not ColnEntVar(0).Contains(strName) Then Return ""
            Return CType(ColnEntVar(0)(strName), String())(1)
        End Function

        ''' <summary>Sets the ev variable, adding it when it is not there; Nothing and DBNull set
        ''' "".</summary>
        Public Sub FnChngEntColValues(ByRef ColnEntVar() As Collection, ByVal strName As String, ByVal objValue As Object)
            Dim strValue As String = If(objValue Is Nothing OrElse IsDBNull(objValue), "", CStr(objValue))
            If ColnEntVar Is Nothing OrElse ColnEntVar.Length = 0 Then ColnEntVar = New Collection() {New Collection}
            If ColnEntVar(0).Contains(strName) Then
                CType(ColnEntVar(0)(strName), String())(1) = strValue
            Else
                ColnEntVar(0).Add(New String() {strName, strValue}, strName)
            End If
        End Sub

    End Class

End Namespace
