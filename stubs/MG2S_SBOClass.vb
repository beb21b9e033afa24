' Stand-in for the maker's library MG2S_SBOClass: tools over the client and the company database.
Namespace MG2S_SBOClass

    Public Class SBOTools
        ' Handed over by the add-on's start.
        Public Shared Application As SAPbouiCOM.Application
        Public Shared Company As SAPbobsCOM.Company
        ' The report log-on for a company that does not use Windows authentication.
        Public Shared ReadOnly SQLLogin As String = ""
        Public Shared ReadOnly SQLPassword As String = ""

        Public Class MenuStrings
        End Class

        Public Class FormStrings
        End Class

        Public Function UDTExists(ByVal tableName As String) As Boolean
            Return Company.Query("SELECT 1 FROM OUTB WHERE TableName = @Name", New Dictionary(Of String, Object) From {{"Name", tableName}}).Values.Count > 0
        End Function

        Public Function UDFExists(ByVal tableName As String, ByVal fieldName As String) As Boolean
            Return Company.Query("SELECT 1 FROM CUFD WHERE TableID = @Table AND AliasID = @Alias",
                                 New Dictionary(Of String, Object) From {{"Table", "@" & tableName}, {"Alias", fieldName}}).Values.Count > 0
        End Function

        Public Function FormExists(ByVal formUID As String) As Boolean
            Return Application.Forms.List.Exists(Function(f) f.UniqueID = formUID)
        End Function

        ''' <summary>Saves the form's position and size under the application name and the form type.</summary>
        Public Shared Sub FormSaveSettings(ByVal appName As String, ByVal formUID As String, ByVal option1 As Boolean, ByVal option2 As Boolean)
            Dim f As SAPbouiCOM.Form = Application.Forms.Item(formUID)
            MG2S_ClassLib.Objets.GlobalSaveSetting(appName, f.TypeEx, "Top", f.Top)
            MG2S_ClassLib.Objets.GlobalSaveSetting(appName, f.TypeEx, "Left", f.Left)
            MG2S_ClassLib.Objets.GlobalSaveSetting(appName, f.TypeEx, "Width", f.Width)
            MG2S_ClassLib.Objets.GlobalSaveSetting(appName, f.TypeEx, "Height", f.Height)
        End Sub
    End Class

End Namespace
