' Prints origin documents for batches on a sales delivery. Load opens a numbered copy of a
' selection form whose grid lists the delivery's batch lines. ItemEvents reacts after the print
' button is pressed by sending every ticked row to print, and then closes the form. print picks
' the report file from the print-type table by matching the item's property groups. It then copies
' the row values into a fresh instance and starts PrintOrigine on its own STA thread, which logs
' the report on, fills its parameters and previews it.
Imports System.Threading
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass
Imports MG2S_ClassLib
Imports MG2S_CrystalInterface
Imports MG2S_CrystalInterface.ICrystalDefinition

Public Class ClsOrigine

    ''' <summary>
    ''' Shared across all forms, so each Load call gives its form a distinct uid suffix: frmPrOrig0,
    ''' frmPrOrig1 and so on.
    ''' </summary>
    Shared IXVINOR_Origine_Count As Integer
    ''' <summary>
    ''' Per-print values. print fills them on a new instance before the thread starts and
    ''' PrintOrigine only reads them, so each report thread works on its own copy.
    ''' </summary>
    Dim FichierRpt As String = Nothing

    Dim DocNum As String = Nothing
    Dim LineNum As String = Nothing
    Dim BatchNum As String = Nothing
    Dim ItemCode As String = Nothing
    Dim Specimen As String = Nothing

    Dim trd As System.Threading.Thread

    ''' <summary>
    ''' Opens a selection form listing the batch lines of the delivery with that number in that
    ''' series, none selected.
    ''' </summary>
    Public Shared Sub Load(ByVal pDocNum As String, ByVal pSeries As Integer)
        Try
            Dim myXML As New System.Xml.XmlDocument
            ' The uid is patched into the loaded XML before LoadBatchActions, so several selection
            ' forms can be open at once without uid clashes.
            Dim FormUID As String = "frmPrOrig" & IXVINOR_Origine_Count.ToString
            IXVINOR_Origine_Count += 1
            myXML.Load(ImpressionAnalyse.AppPath & "frmPrOrig.srf")
            myXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
            ImpressionAnalyse.SBOapp.LoadBatchActions(myXML.InnerXml)
            Dim zeGrid As SAPbouiCOM.Grid = ImpressionAnalyse.SBOforms.Item(FormUID).Items.Item("ZeGrid").Specific
            ' The 'N' column is the tick box that ItemEvents tests for 'Y', and the other aliases
            ' are the names ItemEvents reads back. CInt throws on a non-numeric document number,
            ' which ends in the status-bar message below.
            zeGrid.DataTable.ExecuteQuery("SELECT 'N' as 'Sélectionner', T0.DocNum, T1.BaseLinNum as 'LineNum', T1.BatchNum as 'N° Lot', T1.ItemCode as 'Article' " &
                                          "FROM ODLN T0 INNER JOIN IBT1_Link T1 ON T1.BaseType=15 AND T1.BaseEntry=T0.DocEntry WHERE T0.DocNum=" & CInt(pDocNum).ToString & " AND T0.Series=" & pSeries.ToString)
        Catch ex As Exception
            ImpressionAnalyse.SBOapp.SetStatusBarMessage("ClsOrigine.Load : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, _
                                 ByRef pBubbleEvent As Boolean)

        ' Only after-action events are handled, so nothing here cancels an event through
        ' pBubbleEvent.
        If pEvent.BeforeAction = False Then

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                SBOTools.FormSaveSettings(ImpressionAnalyse.AppName, pFormUID, True, False)
            End If

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                If pEvent.ItemUID = "bPrint" Then
                    Dim zeGrid As SAPbouiCOM.Grid = ImpressionAnalyse.SBOforms.Item(pFormUID).Items.Item("ZeGrid").Specific
                    For i As Integer = 0 To zeGrid.DataTable.Rows.Count - 1

                        ' Each ticked row starts its own print, and all of them share the form's
                        ' Specimen value.
                        If zeGrid.DataTable.GetValue("Sélectionner", i) = "Y" Then
                            print(zeGrid.DataTable.GetValue("DocNum", i), zeGrid.DataTable.GetValue("LineNum", i),
                                  zeGrid.DataTable.GetValue("N° Lot", i), zeGrid.DataTable.GetValue("Article", i),
                                  ImpressionAnalyse.SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Specimen").ValueEx)
                        End If
                    Next

                    ' The form closes even when no row is ticked.
                    ImpressionAnalyse.SBOforms.Item(pFormUID).Close()
                End If
            End If

        End If

    End Sub

    Private Shared Sub print(ByVal pDocNum As String, ByVal pLineNum As String, _
                             ByVal pBatchNum As String, ByVal pItemCode As String, ByVal pSpecimen As String)

        Dim rsTypes As Recordset
        Dim rsItem As Recordset
        Dim sql As String

        Dim FichierRpt As String = ""

        Try
            rsTypes = ImpressionAnalyse.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsItem = ImpressionAnalyse.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsTypes.DoQuery("Select U_StdReport, U_Caract from [@MG2S_BBA_IMPRTYPE] where U_TYPE='ORI'")
            While Not rsTypes.EoF
                ' The 1=0 seed keeps the bracketed condition false until an Or term is added. With
                ' U_Caract '3, 7' the query ends Or QryGroup3='Y' Or QryGroup7='Y' ), and '*' adds
                ' a term that is always true.
                sql = "Select 1 from OITM where itemCode= '" & Objets.StrClean(pItemCode) & "' and ( 1=0 "

                Dim strGroup As String = rsTypes.Fields.Item(1).Value
                If strGroup = "*" Then
                    sql &= " Or 'Y'='Y' "
                Else
                    For i As Integer = 0 To strGroup.Split(",").Length - 1
                        sql &= " Or QryGroup" & strGroup.Split(",")(i).Trim & "='Y' "
                    Next
                End If

                rsItem.DoQuery(sql & ")")
                If Not rsItem.EoF Then
                    FichierRpt = rsTypes.Fields.Item(0).Value.ToString
                    ' The first print-type row whose groups match wins, so the order in which rows
                    ' come back decides the report.
                    Exit While
                End If
                rsTypes.MoveNext()
            End While

            If FichierRpt = "" Then
                'Arrêt du traitement
                ImpressionAnalyse.SBOapp.MessageBox("Les paramètres d'impression ne sont pas valides.", 1, "Ok")
                Exit Sub
            Else
                Dim clt As New ClsOrigine
                clt.FichierRpt = FichierRpt
                clt.BatchNum = pBatchNum
                clt.DocNum = pDocNum
                clt.LineNum = pLineNum
                clt.ItemCode = pItemCode
                clt.Specimen = pSpecimen
                ' The report runs on its own STA thread, the apartment Windows Forms UI needs, so
                ' the event handler returns without waiting for the preview.
                clt.trd = New System.Threading.Thread(AddressOf clt.PrintOrigine)
                clt.trd.SetApartmentState(System.Threading.ApartmentState.STA)
                clt.trd.Start()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub PrintOrigine()

        Dim rd As ICrystalReport = Nothing
        Dim cmp As SAPbobsCOM.Company

        Try
            cmp = ImpressionAnalyse.SBOcomp

            rd = ImpressionAnalyse.CrystalLibTools.loadreport(FichierRpt)

            If cmp.UseTrusted Then
                rd.setTrustedLogon(cmp.Server, cmp.CompanyDB)
            Else
                rd.setLogon(cmp.Server, cmp.CompanyDB, SBOTools.SQLLogin, SBOTools.SQLPassword)
            End If

            Dim PName As String
            ' Only parameters with these five names are filled, and any other report parameter is
            ' left as loaded. The batch number goes into LotNumber.
            For Each PName In rd.Params
                Select Case PName
                    Case "Specimen"
                        rd.ParamValue(PName) = Specimen
                    Case "ItemCode"
                        rd.ParamValue(PName) = ItemCode
                    Case "DocNum"
                        rd.ParamValue(PName) = DocNum
                    Case "LineNum"
                        rd.ParamValue(PName) = LineNum
                    Case "LotNumber"
                        rd.ParamValue(PName) = BatchNum
                End Select
            Next

            ' A report with no rows is not shown, and no message is given.
            If rd.getRowsCount <> 0 Then rd.Preview()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            ' Disposed in every case, including after a failed logon or parameter error.
            If rd IsNot Nothing Then rd.Dispose()
        End Try

    End Sub

End Class
