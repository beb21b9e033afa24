' Stand-in for the maker's library MG2S_ClassLib: SQL text quoting and the user's settings.
Namespace MG2S_ClassLib

    Public Module Objets

        Public Function StrClean(ByVal value As String) As String
            Return value.Replace("'", "''")
        End Function

        Public Function GlobalGetSetting(ByVal appName As String, ByVal section As String, ByVal key As String, ByVal defaultValue As String, Optional ByVal unused As Object = Nothing) As String
            Return GetSetting(appName, section, key, defaultValue)
        End Function

        Public Sub GlobalSaveSetting(ByVal appName As String, ByVal section As String, ByVal key As String, ByVal value As String, Optional ByVal unused As Object = Nothing)
            SaveSetting(appName, section, key, value)
        End Sub

    End Module

End Namespace
