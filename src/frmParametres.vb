' Manages the print-model parameters form. Item presses are routed to file selection, to enabling
' the optional other type, to saving, or to opening the print type settings. A chosen .rpt path is
' written into a user data source of the form. On save, each model is copied into the company
' attachment folder, and its data source is rewritten to point at that copy. All values then go
' into the single row with code 1 of the user table MG2S_PARAMIMP, and each handler looks the form
' up again by its UID.
Imports MG2S_ClassLib
Imports prjImpressionAnalyses.ImpressionAnalyse
Module frmParametres

    Dim IXVINOR_Param_Count As Integer = 0

#Region "Gestion des evenements"


    ''---------------------------------------------------------------
    '' frmParametres_ItemEvent
    '' Gestion des evenements sur le formulaire des paramètres
    '' Param: formuid, pVal, Bubble Event
    ''
    ''---------------------------------------------------------------
    Public Sub frmParametres_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Only item presses are handled, and only after the form has processed them. So when
        ' UpdateEnabled reads the checkbox's data source, it already holds the new value.
        ' pBubbleEvent is never changed.
        If (pEvent.BeforeAction = False) And (pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED) Then

            ' Each search button passes the name of the user data source that will receive the
            ' chosen file path. Any other item is ignored.
            Select Case pEvent.ItemUID

                Case "bRech1" ' -- Recherche édition à rattacher au menu
                    SearchFile(pFormUID, "Modele1")

                Case "bRech2" ' -- Recherche édition à rattacher au menu
                    SearchFile(pFormUID, "Modele2")

                Case "bRechOther" ' -- Recherche édition à rattacher au menu
                    SearchFile(pFormUID, "ModOther")

                Case "cOther" ' -- Action autre type
                    UpdateEnabled(pFormUID)

                Case "bSave" ' -- Enregistrement des données saisies
                    SaveParams(pFormUID)

                Case "bParamO"
                    ToSetParam()

                Case Else

            End Select

        End If

    End Sub

    '--------------------------------------------------------------------------------------
    ' Alimente le databen de l'édition avec le fichier sélectionné
    ' Affiche une boite de dialogue
    '--------------------------------------------------------------------------------------
    Sub SearchFile(ByVal pformUid As String, ByVal type As String)
        Dim fil As OpenFileDialog
        ' A hint box is shown while the dialog is open. It starts with opacity 0, placed 200
        ' pixels left of its centred position, and is then moved to the centre at the default
        ' speed.
        Dim box As New frmMessageBulle
        Dim I As Integer
        box.frmMessageBulle_Load(Nothing, Nothing)
        box.OpaciteNominale = 128
        box.SetOpacite(0)
        box.Top = Screen.PrimaryScreen.WorkingArea.Height - box.Height - 30
        box.Left = ((Screen.PrimaryScreen.WorkingArea.Width) / 2 - box.Width / 2) - 200
        box.SetInfos("Veuillez sélectionner un modèle d'édition")
        box.BackGround_Move(((Screen.PrimaryScreen.WorkingArea.Width) / 2 - box.Width / 2), Screen.PrimaryScreen.WorkingArea.Height - box.Height - 30, frmMessageBulle.DefaultSpeed)
        box.GoUp()
        box.TopMost = True
        box.Show()

        fil = New OpenFileDialog
        fil.Title = "Sélection du modèle d'édition..."
        fil.Filter = "Modèle d'édition (*.rpt)|*.rpt"
        ' The dialog opens in the folder last saved under RepertoireEtat. If no folder has been
        ' stored yet, the application path is used.
        fil.InitialDirectory = Objets.GlobalGetSetting("NORNENIA", "Config", "RepertoireEtat", ImpressionAnalyse.AppPath, Nothing)
        fil.AutoUpgradeEnabled = False
        fil.ShowDialog()
        ' Cancelling leaves FileName empty, so neither the data source nor the stored folder
        ' changes.
        If Not fil.FileName = String.Empty Then
            SBOforms.Item(pformUid).DataSources.UserDataSources.Item(type).ValueEx = fil.FileName
            ' Only the folder is stored. For example, choosing C:\Etats\fact.rpt makes the next
            ' dialog open in C:\Etats.
            Objets.GlobalSaveSetting("NORNENIA", "Config", "RepertoireEtat", (fil.FileName.Substring(0, fil.FileName.LastIndexOf("\"))), Nothing)
        End If
        fil.Dispose()
        ' The box is moved off the right edge of the screen before it is closed.
        box.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width) + 5, Screen.PrimaryScreen.WorkingArea.Height - box.Height - 30, frmMessageBulle.DefaultSpeed)
        box.GoAway()
        ' Twenty-one rounds of DoEvents with a 10 ms sleep, about 210 ms in all, keep messages
        ' flowing so the box can move away before Close runs.
        For I = 0 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next I
        box.Close()
    End Sub

    ''' <summary>
    ''' Checks the two main types, copies each chosen model into the attachment folder, then writes
    ''' the parameter row. It returns early on the first failed check.
    ''' </summary>
    Private Sub SaveParams(ByVal pformuid As String)
        Try
            Dim mtable As SAPbobsCOM.UserTable
            Dim pform As SAPbouiCOM.Form
            Dim strname As String

            pform = ImpressionAnalyse.SBOforms.Item(pformuid)

            ' -- Contrôle Type 1
            If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Type1").ValueEx = "" Then
                If SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Carac1").ValueEx = "" OrElse _
                SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele1").ValueEx = "" Then
                    ImpressionAnalyse.SBOapp.MessageBox("Impossible de valider les paramètres pour le type d'impression 1", 1, "Ok", "", "")
                    Exit Sub
                End If
            End If
            ' -- Contrôle Type 2
            If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Type2").ValueEx = "" Then
                If SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Carac2").ValueEx = "" OrElse _
                SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele2").ValueEx = "" Then
                    ImpressionAnalyse.SBOapp.MessageBox("Impossible de valider les paramètres pour le type d'impression 2", 1, "Ok", "", "")
                    Exit Sub
                End If
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Recopie du modèle 1 dans AttachMentPath
            If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele1").ValueEx = "" Then
                strname = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele1").ValueEx
                strname = strname.Substring(strname.LastIndexOf("\") + 1)
                If IO.File.Exists(SBOcomp.AttachMentPath & "\" & strname) Then
                    If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele1").ValueEx.StartsWith(SBOcomp.AttachMentPath) Then
                        IO.File.Delete(SBOcomp.AttachMentPath & "\" & strname)
                    End If
                End If
                If Not IO.File.Exists(SBOcomp.AttachMentPath & "\" & strname) Then
                    IO.File.Copy(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele1").ValueEx, SBOcomp.AttachMentPath & "\" & strname)
                End If
                ' The data source now points at the copy, so the table stores the attachment path.
                ' This happens before the table write, so if that write fails, the copied file and
                ' the rewritten path on the form remain.
                SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele1").ValueEx = SBOcomp.AttachMentPath & "\" & strname
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Recopie du modèle 2 dans AttachMentPath
            If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele2").ValueEx = "" Then
                strname = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele2").ValueEx
                strname = strname.Substring(strname.LastIndexOf("\") + 1)
                If IO.File.Exists(SBOcomp.AttachMentPath & "\" & strname) Then
                    If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele2").ValueEx.StartsWith(SBOcomp.AttachMentPath) Then
                        IO.File.Delete(SBOcomp.AttachMentPath & "\" & strname)
                    End If
                End If
                If Not IO.File.Exists(SBOcomp.AttachMentPath & "\" & strname) Then
                    IO.File.Copy(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele2").ValueEx, SBOcomp.AttachMentPath & "\" & strname)
                End If
                SBOforms.Item(pformuid).DataSources.UserDataSources.Item("Modele2").ValueEx = SBOcomp.AttachMentPath & "\" & strname
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' Recopie du modèle autre  dans AttachMentPath
            If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("ModOther").ValueEx = "" Then
                strname = SBOforms.Item(pformuid).DataSources.UserDataSources.Item("ModOther").ValueEx
                strname = strname.Substring(strname.LastIndexOf("\") + 1)
                If IO.File.Exists(SBOcomp.AttachMentPath & "\" & strname) Then
                    If Not SBOforms.Item(pformuid).DataSources.UserDataSources.Item("ModOther").ValueEx.StartsWith(SBOcomp.AttachMentPath) Then
                        IO.File.Delete(SBOcomp.AttachMentPath & "\" & strname)
                    End If
                End If
                If Not IO.File.Exists(SBOcomp.AttachMentPath & "\" & strname) Then
                    IO.File.Copy(SBOforms.Item(pformuid).DataSources.UserDataSources.Item("ModOther").ValueEx, SBOcomp.AttachMentPath & "\" & strname)
                End If
                SBOforms.Item(pformuid).DataSources.UserDataSources.Item("ModOther").ValueEx = SBOcomp.AttachMentPath & "\" & strname
            End If


            ' -- Vérification si enregistrement déjà présent
            mtable = SBOcomp.UserTables.Item("MG2S_PARAMIMP")
            ' An existing record "1" is updated in place, so a save that fails keeps the stored
            ' parameters; a missing one is added.
            Dim bExists As Boolean = mtable.GetByKey("1")

            ' All parameters live in one row whose code and name are both 1.
            mtable.Code = "1"
            mtable.Name = "1"

            mtable.UserFields.Fields.Item("U_Type1").Value = pform.DataSources.UserDataSources.Item("Type1").ValueEx
            mtable.UserFields.Fields.Item("U_Cat1").Value = pform.DataSources.UserDataSources.Item("Carac1").ValueEx
            mtable.UserFields.Fields.Item("U_Std_Type1").Value = pform.DataSources.UserDataSources.Item("Modele1").ValueEx

            mtable.UserFields.Fields.Item("U_Type2").Value = pform.DataSources.UserDataSources.Item("Type2").ValueEx
            mtable.UserFields.Fields.Item("U_Cat2").Value = pform.DataSources.UserDataSources.Item("Carac2").ValueEx
            mtable.UserFields.Fields.Item("U_Std_Type2").Value = pform.DataSources.UserDataSources.Item("Modele2").ValueEx

            mtable.UserFields.Fields.Item("U_TypeO").Value = pform.DataSources.UserDataSources.Item("TypeOther").ValueEx
            mtable.UserFields.Fields.Item("U_CatO").Value = pform.DataSources.UserDataSources.Item("CaracOther").ValueEx
            mtable.UserFields.Fields.Item("U_Std_TypeO").Value = pform.DataSources.UserDataSources.Item("ModOther").ValueEx
            ' -- Option autre active ou non
            mtable.UserFields.Fields.Item("U_TypeO_Act").Value = pform.DataSources.UserDataSources.Item("Other").ValueEx


            ' Update and Add return 0 on success. Any other code is reported with the company's
            ' last error description.
            If If(bExists, mtable.Update(), mtable.Add()) <> 0 Then
                SBOapp.SetStatusBarMessage("SaveParams : Echec (" & SBOcomp.GetLastErrorDescription & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If

            ' The form closes only after the record is saved. Every failure exits earlier and
            ' leaves the form open with its values.
            pform.Close() 'fermeture du formulaire

            SBOapp.MessageBox("Sauvegarde des paramètres effectuée", 1, "Ok", "", "")
        Catch ex As Exception
            ' Any exception is shown in the status bar and leaves the form open, for example a
            ' failed file copy or delete, or a data source or field name missing from the form or
            ' table.
            SBOapp.SetStatusBarMessage("SaveParams : Echec (" & ex.Message & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the print type settings.
    ''' </summary>
    Private Sub ToSetParam()
        frmParamImprType.Load()
    End Sub

    ''' <summary>
    ''' The other type's combo, characteristic field and search button are enabled only when the
    ''' Other data source is exactly Y. Any other value, including an empty one, disables all three.
    ''' </summary>
    Private Sub UpdateEnabled(ByVal pformUID As String)
        Try
            Dim pform As SAPbouiCOM.Form
            pform = SBOforms.Item(pformUID)
            If SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Other").ValueEx = "Y" Then
                pform.Items.Item("cTypeOther").Enabled = True
                pform.Items.Item("tCaracOthe").Enabled = True
                pform.Items.Item("bRechOther").Enabled = True
            Else
                pform.Items.Item("cTypeOther").Enabled = False
                pform.Items.Item("tCaracOthe").Enabled = False
                pform.Items.Item("bRechOther").Enabled = False
            End If
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("UpdateEnabled :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

#End Region


End Module
