Namespace FRW.CBS_Config

    ''' <summary>Configuration of the server side: the database connection string.</summary>
    Public Class CBS_Config

        ''' <summary>The connection string written in WELNONO.settings beside the assemblies.</summary>
        Public Function GetCnStr() As String
            Return DAComCon.GetCnStr()
        End Function

    End Class

End Namespace
