''' <summary>
''' Adds print buttons to SAP Business One document forms and sends their clicks to print routines.
''' On form load or resize, Document_Load creates or reuses an "Imprimer CA" button placed beside
''' items "1" and "2". On form type "140" it also adds an "Imprimer CO" button, but only when the
''' user table holds an ORI type. Pressed events on those buttons, after the action, reach the click
''' handlers. The handlers read the document number from item "8" and the series from combo "88",
''' then call PrintDocCertif or ClsOrigine.Load through the shared SBOforms and SBOcomp objects.
''' </summary>
Module frmDocument
    Public Sub Document_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Only after-action events are handled, and pBubbleEvent is never changed, so SAP's own
        ' processing always goes on.
        If pEvent.BeforeAction = False Then
            ' Resize also reruns Document_Load, so the buttons are placed again against items "1"
            ' and "2" after the form's layout changes.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD OrElse pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_RESIZE Then
                Document_Load(pFormUID)
            Else
                ' These UIDs must match the ones Document_Load gives the buttons, or clicks are
                ' ignored.
                If pEvent.ItemUID = "IXVINOR_ImpCA" Then
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        Document_IXVINOR_ImpCA_Click(pFormUID)
                    End If
                End If
                If pEvent.ItemUID = "IXVINOR_ImpO" Then
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        Document_IXVINOR_ImpO_Click(pFormUID)
                    End If
                End If
            End If
        End If
    End Sub
    Public Sub Document_Load(ByVal pFormUID As String)
        Dim oButton As SAPbouiCOM.Button
        Dim oItem As SAPbouiCOM.Item
        Dim oItems As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items
        Try 'ajout bouton imprimer CA
            ' If Add fails, as when a resize reruns this routine after the button exists, the
            ' existing item is fetched instead, so the positioning below applies either way.
            oItem = oItems.Add("IXVINOR_ImpCA", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        Catch
            oItem = oItems.Item("IXVINOR_ImpCA")
        End Try
        ' The button sits 10 pixels right of item "2", level with item "1" and 1.5 times its
        ' width; a width of 65 gives 97.5, which becomes 98 when stored as an integer.
        oItem.Left = oItems.Item("2").Left + oItems.Item("2").Width + 10
        oItem.Top = oItems.Item("1").Top
        oItem.Width = oItems.Item("1").Width * 1.5
        oItem.Height = oItems.Item("1").Height
        oButton = oItem.Specific
        oButton.Caption = "Imprimer CA"

        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The origin button appears only when an ORI type is defined.
        oRset.DoQuery("Select Distinct U_Type from [@MG2S_BBA_IMPRTYPE] where U_Type='ORI'")
        If Not oRset.EoF Then
            ' Only form type "140", whose CA lookup reads ODLN, gets the CO button.
            If SBOforms.Item(pFormUID).TypeEx = "140" Then
                Dim sType As String = oRset.Fields.Item(0).Value.ToString()
                If sType = "ORI" Then
                    Try 'ajout bouton imprimer Origine
                        oItem = oItems.Add("IXVINOR_ImpO", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
                    Catch
                        oItem = oItems.Item("IXVINOR_ImpO")
                    End Try
                    ' The CO button goes 10 pixels right of the CA button and takes its size.
                    oItem.Left = oItems.Item("IXVINOR_ImpCA").Left + oItems.Item("IXVINOR_ImpCA").Width + 10
                    oItem.Top = oItems.Item("IXVINOR_ImpCA").Top
                    oItem.Width = oItems.Item("IXVINOR_ImpCA").Width
                    oItem.Height = oItems.Item("IXVINOR_ImpCA").Height
                    oButton = oItem.Specific
                    oButton.Caption = "Imprimer CO"
                End If
            End If
        End If


    End Sub
    Public Sub Document_IXVINOR_ImpCA_Click(ByVal pFormUID As String)
        Dim DocEntry As Integer
        Dim Type As Integer
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Type "139" reads ORDR and "140" reads ODLN, in the form's series. The ObjType found is
        ' passed to the print routine.
        Select Case SBOforms.Item(pFormUID).TypeEx
            ' For a form type other than "139" or "140", no query runs on the recordset.
            Case "139"
                ' DocNum is only unique within a series, so both values are needed to find one
                ' document.
                oRset.DoQuery("SELECT ObjType, DocEntry,CardCode FROM ORDR WHERE DocNum=" & GetDocNum(pFormUID) & " AND Series=" & GetSeries(pFormUID))
            Case "140"
                oRset.DoQuery("SELECT ObjType, DocEntry,CardCode FROM ODLN WHERE DocNum=" & GetDocNum(pFormUID) & " AND Series=" & GetSeries(pFormUID))
        End Select
        If Not oRset.EoF Then
            ' Only the first row found is used.
            DocEntry = oRset.Fields.Item("DocEntry").Value
            Type = oRset.Fields.Item("ObjType").Value
            PrintDocCertif(Type, CStr(DocEntry), CStr(oRset.Fields.Item("CardCode").Value))
        End If
    End Sub
    Private Function GetDocNum(ByVal pFormUID As String) As Integer
        Dim iDocNum As Integer
        ' TryParse leaves 0 when the text of item "8" is not an integer, so the lookup then
        ' searches for DocNum 0.
        Integer.TryParse(SBOforms.Item(pFormUID).Items.Item("8").Specific.Value.ToString, iDocNum)
        Return iDocNum
    End Function
    ''' <summary>
    ''' The series chosen in combo "88": each series numbers its documents from its own counter.
    ''' </summary>
    Private Function GetSeries(ByVal pFormUID As String) As Integer
        Dim iSeries As Integer
        Integer.TryParse(SBOforms.Item(pFormUID).Items.Item("88").Specific.Value.ToString, iSeries)
        Return iSeries
    End Function
    Public Sub Document_IXVINOR_ImpO_Click(ByVal pFormUID As String)
        Dim oRset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The ORI check and the form type are tested again at click time, so the button does
        ' nothing if either no longer holds.
        oRset.DoQuery("Select Distinct U_Type from [@MG2S_BBA_IMPRTYPE] where U_Type='ORI'")
        If Not oRset.EoF Then
            If SBOforms.Item(pFormUID).TypeEx = "140" Then
                Dim sType As String = oRset.Fields.Item(0).Value.ToString()
                If sType = "ORI" Then
                    ' The raw text of item "8" is passed here, not the parsed number from
                    ' GetDocNum, together with the parsed series.
                    ClsOrigine.Load(SBOforms.Item(pFormUID).Items.Item("8").Specific.Value.ToString, GetSeries(pFormUID))
                End If
            End If
        End If

    End Sub
End Module
