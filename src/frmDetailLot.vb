' Adds an "Imprimer CA" button to a batch detail form when it loads and, when the button is
' pressed, chooses between the standard certificate and a partner-specific one for the form's item
' and batch. DetailLot_ItemEvent routes the after-action load event and the button press to
' DetailLot_Load and the click handler. The click handler reads the item code and batch number
' from the form and checks the item against the analysis print types. It then either calls
' ImpressionAnalyse.PrintStdCertif directly or, if the user agrees, opens frmParamImprType.
Imports System.Resources
Imports System.Windows.Forms

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass
Imports MG2S_ClassLib

Module frmDetailLot

    Sub DetailLot_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        ' Only after-action events are handled: the form load, then presses of the added button.
        If pEvent.BeforeAction = False Then

            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
                DetailLot_Load(pFormUID)
            Else
                If pEvent.ItemUID = "IXVINOR_ImpCA" Then
                    If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                        DetailLots_IXVINOR_ImpCA_Click(pFormUID)
                    End If
                End If
            End If

        End If

    End Sub

    Sub DetailLot_Load(ByVal pFormUID As String)

        Dim oItem As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Dim oItems As SAPbouiCOM.Items

        oItems = ImpressionAnalyse.SBOforms.Item(pFormUID).Items

        oItem = oItems.Add("IXVINOR_ImpCA", SAPbouiCOM.BoFormItemTypes.it_BUTTON)

        ' The button is placed relative to item "37": 160 to its right, at the same top and 1.5
        ' times its width.
        oItem.Left = oItems.Item("37").Left + 160
        oItem.Top = oItems.Item("37").Top
        oItem.Width = oItems.Item("37").Width * 1.5

        oButton = oItem.Specific
        oButton.Caption = "Imprimer CA"

    End Sub

    Sub DetailLots_IXVINOR_ImpCA_Click(ByVal pFormUID As String)

        Dim rs As Recordset
        Dim rsprt As Recordset

        Dim ItemCode As String
        Dim BatchNum As String

        Try

            Dim sql As String
            Dim lstCaract As String
            Dim FirstGroup As Boolean
            Dim Caract As Integer

            rs = ImpressionAnalyse.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsprt = ImpressionAnalyse.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ItemCode = ImpressionAnalyse.SBOforms.Item(pFormUID).Items.Item("40").Specific.Value
            BatchNum = ImpressionAnalyse.SBOforms.Item(pFormUID).Items.Item("62").Specific.Value


            ' Replacing @CardCode with an empty string makes the partner join match only rows
            ' whose U_CardCode is empty. The union takes its column names from its first branch,
            ' so RDR and DLN rows carry 'RDR' or 'DLN' in Type. The outer filter Type='STD' and
            ' UsePart='Y' therefore keeps only the standard rows of types flagged for partner
            ' reports, and only their U_Caract is read.
            rs.DoQuery("Select Caract from (" & _
                ("SELECT T0.U_UsePartReport 'UsePart',T0.Name as Impression,T0.U_Caract 'Caract', " & _
                " case when isnull(cast(T1.U_StdReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Def, " & vbCrLf & _
                "'STD' as 'Type',   " & vbCrLf & _
                "CASE when isnull(cast(T1.U_StdReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_StdReport AS varchar(8000)),'' ) else isnull(cast(T0.U_StdReport AS varchar(8000)),'' ) end as 'RPT' " & vbCrLf & _
                "FROM [@MG2S_BBA_IMPRTYPE]  T0  " & vbCrLf & _
                "Left JOIN [@MG2S_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
                "Where T0.U_Type='ANA' " & vbCrLf & _
                "union all " & vbCrLf & _
                "SELECT T0.U_UsePartReport 'UsePart',T0.Name as impression,T0.U_Caract,  case when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Définition, " & vbCrLf & _
                "'RDR' as Rapport,   " & vbCrLf & _
                "CASE when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_RDRReport AS varchar(8000)),'' ) else isnull(cast(T0.U_RDRReport AS varchar(8000)),'' ) end as 'Modèle RPT' " & vbCrLf & _
                "FROM [@MG2S_BBA_IMPRTYPE]  T0  " & vbCrLf & _
                "Left JOIN [@MG2S_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
                "Where T0.U_Type='ANA' and CASE when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_RDRReport AS varchar(8000)),'' ) else isnull(cast(T0.U_RDRReport AS varchar(8000)),'' ) end <>'' " & vbCrLf & _
                "union all " & vbCrLf & _
                "SELECT T0.U_UsePartReport 'UsePart',T0.Name as impression,T0.U_Caract,  case when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Définition, " & vbCrLf & _
                "'DLN' as Rapport,   " & vbCrLf & _
                "CASE when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_DLNReport AS varchar(8000)),'' ) else isnull(cast(T0.U_DLNReport AS varchar(8000)),'' ) end as 'Modèle RPT' " & vbCrLf & _
                "FROM [@MG2S_BBA_IMPRTYPE]  T0  " & vbCrLf & _
                "Left JOIN [@MG2S_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and  T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
                "Where T0.U_Type='ANA' and CASE when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_DLNReport AS varchar(8000)),'' ) else isnull(cast(T0.U_DLNReport AS varchar(8000)),'' ) end  <>''").Replace("@CardCode", "") & ")V where Type='STD' and UsePart='Y'")


            While Not rs.EoF
                ' A '*' list matches any item, so the partner question is asked at once.
                If rs.Fields.Item(0).Value = "*" Then GoTo Report

                sql = "Select 1 From OITM where ITEMCODE='" & Objets.StrClean(ItemCode) & "' "

                lstCaract = rs.Fields.Item(0).Value
                FirstGroup = True
                ' Entries that are not integers are skipped. With '2,x,5' the query ends and (
                ' QryGroup2='Y' or QryGroup5='Y' ), and with no valid entry it ends and 1=2, which
                ' matches nothing.
                For i As Integer = 0 To lstCaract.Split(",").Length - 1
                    If Integer.TryParse(lstCaract.Split(",")(i), Caract) Then
                        If FirstGroup Then
                            sql &= " and ( "
                            FirstGroup = False
                        Else
                            sql &= " or "
                        End If
                        sql = sql & " QryGroup" & Caract.ToString & "='Y' "
                    End If
                Next
                If FirstGroup Then
                    sql &= " and 1=2"
                Else
                    sql &= " )"
                End If

                rsprt.DoQuery(sql)

                ' A single matching print-type row is enough to offer a partner-specific report.
                If Not rsprt.EoF Then GoTo Report

                rs.MoveNext()
            End While

            ' Reached only when no row matches, so the standard certificate is printed without
            ' asking.
            ImpressionAnalyse.PrintStdCertif(BatchNum, "", ItemCode, False)
            Exit Sub


Report:
            ' MessageBox returns 2 for the second button, Non, which falls back to the standard
            ' certificate. Oui opens frmParamImprType for the item and batch.
            If ImpressionAnalyse.SBOapp.MessageBox("Souhaitez vous utiliser un modèle spécifique partenaire ?", 1, "Oui", "Non") = 2 Then
                ImpressionAnalyse.PrintStdCertif(BatchNum, "", ItemCode, False)
                Exit Sub
            Else
                frmParamImprType.Load(Nothing, ItemCode, BatchNum)
            End If

        Catch ex As Exception
            ' Any failure, including one from the queries, ends here with its message in the
            ' status bar.
            ImpressionAnalyse.SBOapp.SetStatusBarMessage("DetailLots_IXVINOR_ImpCA_Click : " & ex.Message)
        End Try

    End Sub


End Module
