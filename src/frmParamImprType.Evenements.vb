Imports SAPbouiCOM
Imports System.Threading

Partial Public Class frmParamImprType

    ''' <summary>
    ''' Fills ZeGrid with the columns that SaveParams reads, followed by one blank row for a new
    ''' entry: the print types in pane 1, the partner's templates in pane 2.
    ''' </summary>
    Private Shared Sub loadSelect(ByVal pFormUID As String)
        Dim myForm As Form = SBOforms.Item(pFormUID)
        Dim myGrid As Grid = myForm.Items.Item("ZeGrid").Specific

        If myForm.PaneLevel = 1 Then
            myGrid.DataTable.ExecuteQuery("Select Name as 'Impression', U_Caract as 'Caractéristiques', U_Type as 'Type de certificat', " &
                "cast(U_StdReport AS varchar(8000)) as 'Rapport standard', cast(U_RDRReport AS varchar(8000)) as 'Rapport commande', " &
                "cast(U_DLNReport AS varchar(8000)) as 'Rapport livraison', U_UsePartReport as 'Modèles partenaires' from [@MG2S_BBA_IMPRTYPE] " &
                "union all select '', '', '', '', '', '', ''")
        Else
            myGrid.DataTable.ExecuteQuery("Select U_Type as 'Impression', cast(U_StdReport AS varchar(8000)) as 'Rapport standard', " &
                "cast(U_RDRReport AS varchar(8000)) as 'Rapport commande', cast(U_DLNReport AS varchar(8000)) as 'Rapport livraison' " &
                "from [@MG2S_BBA_IMPRPART] where U_CardCode='" & MG2S_ClassLib.StrClean(myForm.DataSources.UserDataSources.Item("CardCode").ValueEx) & "' " &
                "union all select '', '', '', ''")
        End If
    End Sub

    ''' <summary>
    ''' "1" in update mode saves, and the form stays in update mode when the save fails. A
    ''' double-click on a report cell lets the user pick its file. In pane 3 a typed card code
    ''' enables printing the batch's certificate for that partner, or opening its templates.
    ''' </summary>
    Public Shared Sub ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim myForm As Form = SBOforms.Item(pFormUID)
        Dim cardCode As String = myForm.DataSources.UserDataSources.Item("CardCode").ValueEx

        If pEvent.BeforeAction Then
            If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1" AndAlso myForm.Mode = BoFormMode.fm_UPDATE_MODE Then
                pBubbleEvent = SaveParams(pFormUID)
            End If
            Exit Sub
        End If

        Select Case pEvent.EventType
            Case BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "ZeGrid" AndAlso pEvent.ColUID.StartsWith("Rapport") Then
                    Dim searcher As New frmParamImprType
                    searcher.SearchForm = pFormUID
                    searcher.SearchCol = pEvent.ColUID
                    searcher.SearchRow = pEvent.Row
                    ' The file dialog needs an STA thread.
                    Dim searchThread As New Thread(AddressOf searcher.Search)
                    searchThread.SetApartmentState(ApartmentState.STA)
                    searchThread.Start()
                End If
            Case BoEventTypes.et_VALIDATE
                If pEvent.ItemUID = "tCardCode" AndAlso pEvent.ItemChanged Then
                    myForm.Items.Item("bPrint").Enabled = cardCode <> ""
                    myForm.Items.Item("bUpdatePar").Enabled = cardCode <> ""
                End If
            Case BoEventTypes.et_ITEM_PRESSED
                If pEvent.ItemUID = "bPrint" Then
                    ImpressionAnalyse.PrintStdCertif(myForm.DataSources.UserDataSources.Item("BatchNum").ValueEx, cardCode, myForm.DataSources.UserDataSources.Item("ItemCode").ValueEx)
                ElseIf pEvent.ItemUID = "bUpdatePar" Then
                    Load(cardCode)
                End If
        End Select
    End Sub

End Class
