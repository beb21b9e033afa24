' Opens a print-parameter form from the frmParamImprType.srf definition and saves what the user
' enters in its grid "ZeGrid" to the user tables [@MG2S_BBA_IMPRTYPE] and [@MG2S_BBA_IMPRPART].
' Load picks a pane from its arguments: pane 1 for certificate types, pane 2 for one customer's
' reports, and pane 3 for choosing a partner for a batch certificate. Search fills a grid cell
' with a chosen .rpt path, and SearchForm, SearchCol and SearchRow must name the form, column and
' row before it runs. SaveParams replaces either the whole type table or only the current
' customer's rows, depending on the pane. The FrmPartenaires module adds a button to the partner
' form, and pressing it calls Load with that form's card code.
Imports MG2S_ClassLib
Imports SAPbobsCOM
Imports System.Xml
Imports SAPbouiCOM

Partial Public Class frmParamImprType

    ''' <summary>
    ''' Target of Search: the form UID, the DataTable column name and the grid row. Search converts
    ''' the grid row to a DataTable row.
    ''' </summary>
    Dim SearchForm As String
    Dim SearchCol As String
    Dim SearchRow As Integer
    ''' <summary>
    ''' Shared by all instances and never reset. The first Load opens form "frmPIType0", the next
    ''' "frmPIType1", so each open form has its own UID.
    ''' </summary>
    Shared IXVINOR_Param_Count As Integer = 0

    ''' <summary>
    ''' The argument checks run in order. An unknown or non-customer card code stops before any form
    ''' is created. Item and batch together give pane 3, even if a card code is also passed. A card
    ''' code alone gives pane 2, and no arguments give pane 1.
    ''' </summary>
    Public Shared Sub Load(Optional ByVal pCardCode As String = Nothing, Optional ByVal pItemCode As String = Nothing, Optional ByVal pBatchNum As String = Nothing)

        Dim FormUID As String

        Dim myXML As New XmlDocument
        Dim NomCli As String
        Dim frmStd As Form
        Dim oRs As SAPbobsCOM.Recordset

        Try

            If pCardCode IsNot Nothing Then
                oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                ' Only partners with cardType 'C' match. NomCli is set only here and is read only
                ' in the pane-2 branch, which also needs pCardCode.
                oRs.DoQuery("select CardName from OCRD where cardType='C' and CardCode='" & StrClean(pCardCode) & "'")
                If oRs.EoF Then
                    SBOapp.SetStatusBarMessage("Le partenaire n'est pas un client ou n'est pas créé...", BoMessageTime.bmt_Medium, True)
                    Exit Sub
                End If
                NomCli = oRs.Fields.Item(0).Value
            End If
            FormUID = "frmPIType" & IXVINOR_Param_Count.ToString
            IXVINOR_Param_Count += 1
            myXML.Load(AppPath & "frmParamImprType.srf")

            ' The uid attribute in the loaded definition is replaced, so that LoadBatchActions
            ' creates the form under FormUID and SBOforms.Item can fetch it next.
            myXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            SBOapp.LoadBatchActions(myXML.InnerXml)
            frmStd = SBOforms.Item(FormUID)
            ' Typing in the card code field does not change the form's mode.
            frmStd.Items.Item("tCardCode").AffectsFormMode = False

            ' Exit Sub skips loadSelect for pane 3. Update and Print are disabled, and a card code
            ' passed with the batch is checked above but not stored.
            If pItemCode IsNot Nothing AndAlso pBatchNum IsNot Nothing Then
                frmStd.Title = "Sélection du partenaire pour l'impression du certificat du lot " & pBatchNum & "(" & pItemCode & ")"
                frmStd.DataSources.UserDataSources.Item("ItemCode").ValueEx = pItemCode
                frmStd.DataSources.UserDataSources.Item("BatchNum").ValueEx = pBatchNum
                frmStd.Items.Item("bUpdatePar").Enabled = False
                frmStd.Items.Item("bPrint").Enabled = False
                frmStd.PaneLevel = 3
                Exit Sub
            ElseIf pCardCode IsNot Nothing Then
                frmStd.Title = "Paramètres d'impression du partenaire " & NomCli
                frmStd.DataSources.UserDataSources.Item("CardCode").ValueEx = pCardCode
                frmStd.DataSources.UserDataSources.Item("CardName").ValueEx = NomCli
                frmStd.Items.Item("tCardCode").Enabled = False
                frmStd.PaneLevel = 2
            Else
                frmStd.PaneLevel = 1
            End If
            ' Only panes 1 and 2 reach this call.
            loadSelect(FormUID)
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("frmParamImprType_Load : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub
    Public Sub Search()
        Dim RowIndex As Integer
        Dim dlgModele As System.Windows.Forms.OpenFileDialog
        Dim frmBulle As frmMessageBulle
        Dim myGrid As SAPbouiCOM.Grid
        Dim i As Integer

        Try
            ' Pane 3 has no report cells, so nothing is selected there.
            If SBOforms.Item(SearchForm).PaneLevel = 3 Then Exit Sub

            frmBulle = New frmMessageBulle
            frmBulle.frmMessageBulle_Load(Nothing, Nothing)
            frmBulle.OpaciteNominale = 128
            frmBulle.SetOpacite(0)
            frmBulle.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmBulle.Height - 30
            ' The bubble starts 200 pixels left of the screen centre, 30 above the work-area
            ' bottom. BackGround_Move below targets the centre at the same height.
            frmBulle.Left = CInt((System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - frmBulle.Width) / 2 - 200)
            frmBulle.SetInfos("Veuillez sélectionner un modèle d'édition")
            frmBulle.BackGround_Move(CInt((System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width - frmBulle.Width) / 2), System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmBulle.Height - 30, frmMessageBulle.DefaultSpeed)
            frmBulle.GoUp()
            frmBulle.TopMost = True
            frmBulle.Show()

            dlgModele = New System.Windows.Forms.OpenFileDialog
            dlgModele.Title = "Sélection du modèle d'édition..."
            dlgModele.Filter = "Modèle d'édition (*.rpt)|*.rpt"
            dlgModele.AutoUpgradeEnabled = False
            ' The dialog opens in the folder saved by the last successful pick, or in AppPath if
            ' none is stored.
            dlgModele.InitialDirectory = GlobalGetSetting("NORNENIA", "Config", "RepertoireEtat", AppPath, Nothing)

            myGrid = SBOforms.Item(SearchForm).Items.Item("ZeGrid").Specific
            ' Computed before the dialog, because grid and DataTable row numbers can differ.
            RowIndex = myGrid.GetDataTableRowIndex(SearchRow)
            If dlgModele.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                myGrid.DataTable.SetValue(SearchCol, RowIndex, dlgModele.FileName)
                ' The folder is the text before the last backslash. For example,
                ' "C:\Etats\cert.rpt" stores "C:\Etats" for the next dialog.
                GlobalSaveSetting("NORNENIA", "Config", "RepertoireEtat", dlgModele.FileName.Substring(0, dlgModele.FileName.LastIndexOf("\")), Nothing)
            Else
                ' Cancel clears any path already in the cell.
                myGrid.DataTable.SetValue(SearchCol, RowIndex, "")
            End If
            ' Both outcomes change the cell, so the form goes to update mode even after a cancel.
            SBOforms.Item(SearchForm).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
            dlgModele.Dispose()

            frmBulle.BackGround_Move(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width + 5, System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height - frmBulle.Height - 30, frmMessageBulle.DefaultSpeed)
            frmBulle.GoAway()
            ' 21 passes of 10 ms, about 210 ms, pump messages so GoAway can play before Close.
            For i = 0 To 20
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next
            frmBulle.Close()
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("Search : Echec (" & ex.Message & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when rows were written. Validation failures, an empty grid, an exception
    ''' or pane 3 give False (pane 3 through the Boolean default).
    ''' </summary>
    Private Shared Function SaveParams(ByVal pformuid As String) As Boolean

        Dim myForm As SAPbouiCOM.Form
        Dim myGrid As SAPbouiCOM.Grid
        Dim Command As String
        Dim i As Integer
        Dim oRs As SAPbobsCOM.Recordset
        Dim cardCode As String
        Dim ht As System.Collections.Hashtable
        Dim CommandPart As String

        Dim j As Integer
        Dim oRs2 As SAPbobsCOM.Recordset
        Dim htCodes As System.Collections.Hashtable
        Dim code As String
        Dim k As Integer

        Try

            ' A Tab is sent first, moving focus off the cell being edited before the grid is read.
            SBOapp.SendKeys("{TAB}")
            myForm = SBOforms.Item(pformuid)
            myGrid = myForm.Items.Item("ZeGrid").Specific

            ' Rows with an empty "Impression" are skipped. One named row missing a mandatory field
            ' aborts the save before anything is deleted.
            If myForm.PaneLevel = 1 Then
                Command = ""
                For i = 0 To myGrid.DataTable.Rows.Count - 1
                    If myGrid.DataTable.GetValue("Impression", i) <> "" Then
                        If myGrid.DataTable.GetValue("Type de certificat", i) = "" OrElse myGrid.DataTable.GetValue("Rapport standard", i) = "" OrElse myGrid.DataTable.GetValue("Caractéristiques", i) = "" Then
                            SBOapp.SetStatusBarMessage("Les champs 'Caractéristiques', 'Type de certificat' et 'Rapport standard' sont obligatoires", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Return False
                        End If
                        ' Code is the grid row index, so codes follow grid positions. For example,
                        ' named rows 0 and 2 give codes '0' and '2'.
                        Command = Command & vbCrLf & "Insert into [@MG2S_BBA_IMPRTYPE] (Code,Name , U_Caract , U_Type , U_StdReport, U_RDRReport , U_DLNReport, U_UsePartReport) " &
                            "Values ( '" & i.ToString & "','" & StrClean(myGrid.DataTable.GetValue("Impression", i)) & "','" & StrClean(myGrid.DataTable.GetValue("Caractéristiques", i)) & "','" &
                            StrClean(myGrid.DataTable.GetValue("Type de certificat", i)) & "','" & StrClean(myGrid.DataTable.GetValue("Rapport standard", i)) & "','" &
                            StrClean(myGrid.DataTable.GetValue("Rapport commande", i)) & "','" & StrClean(myGrid.DataTable.GetValue("Rapport livraison", i)) & "','" &
                            StrClean(myGrid.DataTable.GetValue("Modèles partenaires", i)) & "')"
                    End If
                Next i
                ' With no named rows, the table is left untouched.
                If Command <> "" Then
                    oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                    ' The table is emptied before the batch of inserts, which is sent as one
                    ' CRLF-separated query, so it ends up holding exactly the named grid rows.
                    oRs.DoQuery("delete from [@MG2S_BBA_IMPRTYPE] ")
                    oRs.DoQuery(Command)
                    SBOapp.SetStatusBarMessage("Sauvegarde des paramètres effectuée", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SaveParams = True
                Else
                    SBOapp.SetStatusBarMessage("Aucune impression définie", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SaveParams = False
                End If
            ElseIf myForm.PaneLevel = 2 Then
                'Partenaires
                CommandPart = ""
                ' Partner rows are keyed by the card code held in the form's user data source.
                cardCode = myForm.DataSources.UserDataSources.Item("CardCode").ValueEx
                ' Holds the Impression values already saved in this pass, so a second row with the
                ' same Impression rejects the whole save.
                ht = New System.Collections.Hashtable
                ' The codes of the other partners' rows, which the delete below keeps.
                htCodes = New System.Collections.Hashtable
                oRs2 = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                ' isnull counts rows with a null card code as other partners. This partner's own
                ' codes are left out because the delete below frees them.
                oRs2.DoQuery("select Code from [@MG2S_BBA_IMPRPART] where isnull(U_CardCode,'')<>'" & StrClean(cardCode) & "'")
                While Not oRs2.EoF
                    htCodes.Add(oRs2.Fields.Item(0).Value.ToString, Nothing)
                    oRs2.MoveNext()
                End While
                For j = 0 To myGrid.DataTable.Rows.Count - 1
                    If myGrid.DataTable.GetValue("Impression", j) <> "" Then

                        ' Only the standard report is mandatory here, unlike pane 1.
                        If myGrid.DataTable.GetValue("Rapport standard", j) = "" Then
                            SBOapp.SetStatusBarMessage("Le champ 'Rapport standard' est obligatoire", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Return False
                        End If
                        If ht.ContainsKey(myGrid.DataTable.GetValue("Impression", j)) Then
                            SBOapp.SetStatusBarMessage("Il est impossible de redéfinir 2 fois la même impression.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            Return False
                        End If
                        ' Code and Name are the last 8 characters of the card code followed by the
                        ' row index; "C0001234" with row 3 gives "00012343". A code that another
                        ' row holds gets a counter as well: "00123431", then "00123432"...
                        code = Right(cardCode & j.ToString, 8)
                        k = 0
                        While htCodes.ContainsKey(code)
                            k += 1
                            code = Right(cardCode & j.ToString & k.ToString, 8)
                        End While
                        ' Registered at once, so later rows in the same save also avoid this code.
                        htCodes.Add(code, Nothing)
                        CommandPart = CommandPart & vbCrLf & "Insert into [@MG2S_BBA_IMPRPART] (Code,Name , U_Type ,U_CardCode,  U_StdReport, U_RDRReport , U_DLNReport) " &
                            "Values ( '" & StrClean(code) & "','" & StrClean(code) & "','" & StrClean(myGrid.DataTable.GetValue("Impression", j)) & "','" & StrClean(cardCode) & "','" &
                            StrClean(myGrid.DataTable.GetValue("Rapport standard", j)) & "','" & StrClean(myGrid.DataTable.GetValue("Rapport commande", j)) & "','" & StrClean(myGrid.DataTable.GetValue("Rapport livraison", j)) & "')"
                        ht.Add(myGrid.DataTable.GetValue("Impression", j), myGrid.DataTable.GetValue("Impression", j))
                    End If
                Next
                ' No named rows means this partner's existing rows stay as they are.
                If CommandPart <> "" Then
                    oRs2 = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                    ' Only this partner's rows are removed. The new codes were chosen to avoid
                    ' every remaining row.
                    oRs2.DoQuery("delete from [@MG2S_BBA_IMPRPART] where U_CardCode='" & StrClean(cardCode) & "'")
                    oRs2.DoQuery(CommandPart)
                    SBOapp.SetStatusBarMessage("Sauvegarde des paramètres effectuée", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SaveParams = True
                Else
                    SBOapp.SetStatusBarMessage("Aucune impression définie", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SaveParams = False
                End If
            End If

            Exit Function
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("SaveParams : Echec (" & ex.Message & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            SaveParams = False
        End Try
    End Function

    Private Shared Sub UpdateEnabled(ByVal pformUID As String)
        Try
            Dim myform As SAPbouiCOM.Form = SBOforms.Item(pformUID)
            ' Only "Y" enables the three "Other" items, and any other value disables them.
            If myform.DataSources.UserDataSources.Item("Other").ValueEx = "Y" Then
                myform.Items.Item("cTypeOther").Enabled = True
                myform.Items.Item("tCaracOthe").Enabled = True
                myform.Items.Item("bRechOther").Enabled = True
            Else
                myform.Items.Item("cTypeOther").Enabled = False
                myform.Items.Item("tCaracOthe").Enabled = False
                myform.Items.Item("bRechOther").Enabled = False
            End If
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("UpdateEnabled :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

End Class

''' <summary>
''' Hooks the print-parameter form into the partner form: it adds a button on load and opens
''' frmParamImprType when the button is pressed.
''' </summary>
Module FrmPartenaires


    Public Sub FrmPartenaires_ItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubbleEvent As Boolean)

        ' Only after-action events are handled, and pBubbleEvent is never changed.
        If pEvent.BeforeAction Then Exit Sub
        If pEvent.EventType = BoEventTypes.et_FORM_LOAD Then
            FrmPartenaires_Load(pFormUID)
            Exit Sub
        End If

        If pEvent.ItemUID = "IXVINOR_BBApr" AndAlso pEvent.EventType = BoEventTypes.et_ITEM_PRESSED Then
            ' The text of item "5" is passed as pCardCode, so Load rejects it unless it is an
            ' existing customer.
            frmParamImprType.Load(SBOforms.Item(pFormUID).Items.Item("5").Specific.String)
        End If

    End Sub

    Public Sub FrmPartenaires_Load(ByVal pFormUID As String)
        Try
            Dim myBtnB As Button
            Dim myItemB As Item
            Dim oRs As SAPbobsCOM.Recordset
            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' The button is added only when at least one certificate type has U_UsePartReport='Y'.
            oRs.DoQuery("Select 1 from [@MG2S_BBA_IMPRTYPE] where U_UsePartReport='Y'")
            If oRs.EoF Then Exit Sub

            Dim myItemSource As Items
            myItemSource = SBOforms.Item(pFormUID).Items

            ' The button sits 160 pixels right of item "1", at the same top and twice its width.
            ' Any error here is swallowed, and the form is left without the button.
            myItemB = myItemSource.Add("IXVINOR_BBApr", BoFormItemTypes.it_BUTTON)
            myItemB.Left = myItemSource.Item("1").Left + 160
            myItemB.Top = myItemSource.Item("1").Top
            myItemB.Width = myItemSource.Item("1").Width * 2
            myBtnB = myItemB.Specific
            myBtnB.Caption = "Modèles de certificats"
        Catch ex As Exception

        End Try
    End Sub


End Module
