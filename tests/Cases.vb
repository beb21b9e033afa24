''' <summary>
''' One test a job of the add-on, then its rules and error paths, each through the client stand-in.
''' </summary>
Module Cases

    ''' <summary>
    ''' Both runs share one file made by NewFile, not NewCompany, so the second run starts on
    ''' whatever the first one created. The first run expects the structure-change message, the
    ''' three table names from the OUTB query, and both frmPIType0 and frmPIType1 open after the
    ''' menu is used.
    ''' </summary>
    Public Sub StartInstallsOnceThenOpensNothing()
        Dim db As String = NewFile()
        Dim first As String = Run(db, "forms", "sql select TableName from OUTB", "menu MG2S_BBA_PARAMIMP", "forms")
        Expect(first, "Modifications de la structure de la base de données terminées.", "MG2S_BBA_IMPRTYPE", "MG2S_BBA_IMPRPART", "MG2S_BBAPARAMS",
               "frmPIType0 | MG2S_ParamImprType", "frmPIType1 | MG2S_ParamImprType")
        Dim again As String = Run(db, "forms", "menu MG2S_BBA_PARAMIMP", "forms")
        ' This is an exact comparison, not Contains. Any other output fails the test: the
        ' structure message, or a form listed by the first forms command before the menu is used.
        If again <> "frmPIType0 | MG2S_ParamImprType | Paramètres d'impressions" & vbLf Then Throw New Exception("second start printed:" & vbLf & again)
    End Sub

    ''' <summary>
    ''' Row 0 is filled and saved with item 1. A second menu use then opens frmPIType1, whose grid
    ''' must reload the saved row followed by an empty row 1.
    ''' </summary>
    Public Sub PrintTypesAreSavedAndListed()
        Dim out As String = Run(NewCompany(), "menu MG2S_BBA_PARAMIMP",
            "cell frmPIType0 ZeGrid 0 Impression Analyse", "cell frmPIType0 ZeGrid 0 Caractéristiques 3,12",
            "cell frmPIType0 ZeGrid 0 ""Type de certificat"" ANA", "cell frmPIType0 ZeGrid 0 ""Rapport standard"" std.rpt",
            "cell frmPIType0 ZeGrid 0 ""Modèles partenaires"" Y", "click frmPIType0 1", "menu MG2S_BBA_PARAMIMP", "show frmPIType1")
        ' Columns print in table order. The two empty cells between std.rpt and Y are the order
        ' and delivery reports that were never typed.
        Expect(out, "[status] Sauvegarde des paramètres effectuée", "0 | Analyse | 3,12 | ANA | std.rpt |  |  | Y" & vbLf & "    1 |  |  |  |  |  |  | " & vbLf)
    End Sub

    ''' <summary>
    ''' The first save lacks Caractéristiques and Type de certificat. The second save has Impression
    ''' cleared, so no row counts as defined. The form must stay in pane 1 update mode, and the
    ''' count of 0 proves neither click wrote anything.
    ''' </summary>
    Public Sub PrintTypesNeedTheirFieldsAndOneRow()
        Dim out As String = Run(NewCompany(), "menu MG2S_BBA_PARAMIMP",
            "cell frmPIType0 ZeGrid 0 Impression Analyse", "cell frmPIType0 ZeGrid 0 ""Rapport standard"" std.rpt", "click frmPIType0 1",
            "cell frmPIType0 ZeGrid 0 Impression """"", "click frmPIType0 1", "show frmPIType0", "sql select count(*) as Saved from [@MG2S_BBA_IMPRTYPE]")
        Expect(out, "Les champs 'Caractéristiques', 'Type de certificat' et 'Rapport standard' sont obligatoires", "Aucune impression définie",
               "pane 1 fm_UPDATE_MODE", "Saved" & vbLf & "0" & vbLf)
    End Sub

    ''' <summary>
    ''' The type starts with U_UsePartReport 'N', and a template for BC000001 already exists. S1 is
    ''' a supplier, so the first button click must only set a status message and open no form.
    ''' AC000001 is the customer added here.
    ''' </summary>
    Public Sub PartnerTemplatesOfOneCustomer()
        Dim db As String = NewCompany("('0', 'Analyse', '3', 'ANA', 'std.rpt', '', '', 'N')")
        Dim out As String = Run(db, "sql insert into OCRD values ('AC000001', 'Client A', 'C')",
            "sql insert into [@MG2S_BBA_IMPRPART] values ('C0000010', 'C0000010', 'Analyse', 'BC000001', 'b.rpt', '', '')",
            "open 134", "show F_1", "sql update [@MG2S_BBA_IMPRTYPE] set U_UsePartReport = 'Y'", "open 134", "show F_2",
            "set F_2 5 S1", "click F_2 IXVINOR_BBApr", "forms", "set F_2 5 AC000001", "click F_2 IXVINOR_BBApr", "show frmPIType0",
            "cell frmPIType0 ZeGrid 0 Impression Analyse", "cell frmPIType0 ZeGrid 0 ""Rapport standard"" a.rpt", "click frmPIType0 1",
            "sql select U_CardCode, U_StdReport from [@MG2S_BBA_IMPRPART] order by U_CardCode")
        ' This slice covers the output before F_2 appears, which is the run where the flag was
        ' still 'N'. If F_2 never prints, IndexOf gives -1, Substring throws, and the test fails
        ' all the same.
        Refuse(out.Substring(0, out.IndexOf("F_2")), "Modèles de certificats")
        ' The forms listing right after the status line still starts with F_1, so no partner form
        ' opened for S1. The final query must return both partners' rows, so saving AC000001
        ' leaves BC000001's template untouched.
        Expect(out, "IXVINOR_BBApr [Modèles de certificats]", "[status] Le partenaire n'est pas un client ou n'est pas créé..." & vbLf & "F_1 | 134",
               """Paramètres d'impression du partenaire Client A"" pane 2", "    0 |  |  |  | " & vbLf & "  @CardCode = AC000001",
               "Sauvegarde des paramètres effectuée", "AC000001 | a.rpt" & vbLf & "BC000001 | b.rpt" & vbLf)
    End Sub

    ''' <summary>
    ''' C1 already has an Analyse template. Row 1 first lacks a report, then duplicates that Analyse
    ''' row. No save message may appear, and the table must still hold only c1.rpt.
    ''' </summary>
    Public Sub PartnerTemplatesNeedAReportAndNoTwin()
        Dim out As String = Run(NewCompany("('0', 'Analyse', '3', 'ANA', 'std.rpt', '', '', 'Y')"),
            "sql insert into [@MG2S_BBA_IMPRPART] values ('C10', 'C10', 'Analyse', 'C1', 'c1.rpt', '', '')", "open 134", "set F_1 5 C1", "click F_1 IXVINOR_BBApr",
            "cell frmPIType0 ZeGrid 1 Impression Analyse", "click frmPIType0 1", "cell frmPIType0 ZeGrid 1 ""Rapport standard"" c1.rpt", "click frmPIType0 1",
            "sql select U_StdReport from [@MG2S_BBA_IMPRPART]")
        Expect(out, "Le champ 'Rapport standard' est obligatoire", "Il est impossible de redéfinir 2 fois la même impression.", "U_StdReport" & vbLf & "c1.rpt" & vbLf)
        Refuse(out, "Sauvegarde")
    End Sub

    Public Sub ReportCellDoubleClickStartsTheSearch()
        ' Only the second double-click may start a search; the first one, on Impression, must not.
        Dim out As String = Run(NewCompany(), "menu MG2S_BBA_PARAMIMP", "dblclick frmPIType0 ZeGrid 0 Impression", "dblclick frmPIType0 ZeGrid 0 ""Rapport livraison""")
        ' Splitting on the marker gives exactly two pieces only when the failed-search status
        ' appears once.
        If out.Split({"[status] Search : Echec ("}, StringSplitOptions.None).Length <> 2 Then Throw New Exception("one search expected:" & vbLf & out)
    End Sub

    Public Sub BatchDetailsPrintTheStandardCertificate()
        Dim std As String = Report("select ItemName from OITM where ItemCode = {?ItemCode} and {?BatchNum} <> '' and {?NbCarItem} >= 0")
        ' The type's Caractéristiques 'x,3' includes property 3, which A1 has and A2 lacks. With
        ' the flag at 'N', no partner question may be asked.
        Dim out As String = Run(NewCompany("('0', 'Analyse', 'x,3', 'ANA', '" & std & "', '', '', 'N')"),
            "open 65053", "set F_1 40 A1", "set F_1 62 L1", "click F_1 IXVINOR_ImpCA",
            "sql insert into [@MG2S_BBAPARAMS] values ('1', '1', 40)", "set F_1 62 L2", "click F_1 IXVINOR_ImpCA",
            "set F_1 40 A2", "click F_1 IXVINOR_ImpCA")
        ' NbCarItem is 0 before the MG2S_BBAPARAMS row exists and 40 after it. Switching to A2
        ' must give the message about the lot having no print type.
        Expect(out, "[preview] " & std & vbLf & "  ItemCode = A1" & vbLf & "  BatchNum = L1" & vbLf & "  NbCarItem = 0" & vbLf & "  | Vin rouge" & vbLf,
               "  BatchNum = L2" & vbLf & "  NbCarItem = 40" & vbLf, "[message] Le numéro de lot L2 n'est pas identifié comme ayant un type d'impression associé.")
        Refuse(out, "Souhaitez vous")
    End Sub

    Public Sub BatchDetailsLetTheUserChooseAPartner()
        Dim std As String = Report("select 'standard', {?CardCode}")
        Dim c1 As String = Report("select 'C1', {?CardCode}, {?BatchNum}")
        ' The lines "2" and "1" answer the partner question. "2" prints the standard report with
        ' an empty CardCode; "1" opens the partner selection form. C2 has no template, so it falls
        ' back to std. C1 has one, so it prints c1.
        Dim out As String = Run(NewCompany("('0', 'Analyse', '*', 'ANA', '" & std & "', '', '', 'Y')"),
            "sql insert into [@MG2S_BBA_IMPRPART] values ('C10', 'C10', 'Analyse', 'C1', '" & c1 & "', '', '')",
            "open 65053", "set F_1 40 A2", "set F_1 62 L1", "click F_1 IXVINOR_ImpCA", "2", "click F_1 IXVINOR_ImpCA", "1",
            "show frmPIType0", "set frmPIType0 tCardCode C2", "click frmPIType0 bPrint", "set frmPIType0 tCardCode C1", "click frmPIType0 bPrint",
            "click frmPIType0 bUpdatePar", "forms")
        Expect(out, "[message] Souhaitez vous utiliser un modèle spécifique partenaire ?" & vbLf & "  1: Oui" & vbLf & "  2: Non",
               """Sélection du partenaire pour l'impression du certificat du lot L1(A2)"" pane 3", "bPrint [Imprimer] (disabled)",
               "[preview] " & std & vbLf & "  CardCode = " & vbLf, "[preview] " & std & vbLf & "  CardCode = C2" & vbLf,
               "[preview] " & c1 & vbLf & "  CardCode = C1" & vbLf & "  BatchNum = L1" & vbLf & "  | C1 | C1 | L1",
               "frmPIType1 | MG2S_ParamImprType | Paramètres d'impression du partenaire Client Un")
    End Sub

    ''' <summary>
    ''' Rouge, property 3, has order and delivery reports and allows partner templates. Blanc,
    ''' property 5, has only std2. C1's Rouge template replaces rdr on orders only.
    ''' </summary>
    Public Sub OrdersAndDeliveriesPrintEachBatch()
        Dim query As String = "select {?DocEntry}, ItemName from OITM where ItemCode = {?ItemCode}"
        Dim rdr As String = Report(query), dln As String = Report(query), c1rdr As String = Report(query), std2 As String = Report(query)
        ' Both orders share number 100 and differ by series, so the second click must print
        ' DocEntry 2 with rdr, because C2 has no template. Delivery 201 has no link rows, so it
        ' prints the no-batch status.
        Dim out As String = Run(NewCompany("('0', 'Rouge', '3', 'ANA', 'std.rpt', '" & rdr & "', '" & dln & "', 'Y')", "('1', 'Blanc', '5', 'ANA', '" & std2 & "', '', '', 'N')"),
            "sql insert into [@MG2S_BBA_IMPRPART] values ('C10', 'C10', 'Rouge', 'C1', 'c1.rpt', '" & c1rdr & "', '')",
            "sql insert into ORDR (DocEntry, DocNum, Series, CardCode) values (1, 100, 1, 'C1'), (2, 100, 2, 'C2')",
            "sql insert into ODLN (DocEntry, DocNum, CardCode) values (5, 200, 'C1'), (6, 201, 'C1')",
            "sql insert into IBT1_Link values ('A1', 'L1', 17, 1, 0, 2, 5), ('A1', 'L1', 17, 2, 0, 2, 5), ('A2', 'L2', 15, 5, 0, 1, 3), ('A1', 'L3', 15, 5, 1, 1, 2)",
            "open 139", "set F_1 8 100", "click F_1 IXVINOR_ImpCA", "set F_1 88 2", "click F_1 IXVINOR_ImpCA",
            "open 140", "set F_2 8 201", "click F_2 IXVINOR_ImpCA", "set F_2 8 200", "click F_2 IXVINOR_ImpCA")
        ' Delivery 200 prints one preview per batch: dln for A1, and std2 for A2. std2 is printed
        ' with an empty DocEntry.
        Expect(out, "[preview] " & c1rdr & vbLf & "  DocEntry = 1" & vbLf & "  ItemCode = A1" & vbLf & "  | 1 | Vin rouge",
               "[preview] " & rdr & vbLf & "  DocEntry = 2" & vbLf, "[status] Le document ne contient pas de lot",
               "[preview] " & dln & vbLf & "  DocEntry = 5" & vbLf & "  ItemCode = A1" & vbLf, "[preview] " & std2 & vbLf & "  DocEntry = " & vbLf & "  ItemCode = A2" & vbLf)
    End Sub

    ''' <summary>
    ''' Origine accepts any property ('*'). Both deliveries are numbered 200, but only DocEntry 5's
    ''' two lines may fill the grid. That is why L9, on DocEntry 6, must never print.
    ''' </summary>
    Public Sub OriginCertificateOfTheSelectedLines()
        Dim ori As String = Report("select {?Specimen}, {?ItemCode}, {?DocNum}, {?LineNum}, {?LotNumber}")
        Dim out As String = Run(NewCompany("('0', 'Analyse', '3', 'ANA', 'std.rpt', '', '', 'N')", "('1', 'Autre', '5', 'AUT', 'std.rpt', '', '', 'N')",
                                           "('2', 'Origine', '*', 'ORI', '" & ori & "', '', '', 'N')"),
            "sql insert into ODLN (DocEntry, DocNum, Series, CardCode) values (5, 200, 1, 'C1'), (6, 200, 2, 'C2')",
            "sql insert into IBT1_Link values ('A2', 'L2', 15, 5, 0, 1, 3), ('A1', 'L3', 15, 5, 1, 1, 2), ('A1', 'L9', 15, 6, 0, 1, 1)",
            "open 139", "show F_1", "open 140", "set F_2 8 200", "click F_2 IXVINOR_ImpO", "show frmPrOrig0",
            "cell frmPrOrig0 ZeGrid 1 Sélectionner Y", "set frmPrOrig0 cSpecimen Y", "click frmPrOrig0 bPrint", "forms")
        Refuse(out.Substring(0, out.IndexOf("F_2")), "Imprimer CO")
        ' The text "frmPrOrig0 |" must appear nowhere, so the final forms listing no longer holds
        ' the origin form after printing.
        Refuse(out, "frmPrOrig0 |", "L9")
        Expect(out, "    # | Sélectionner | DocNum | LineNum | N° Lot | Article" & vbLf & "    0 | N | 200 | 0 | L2 | A2" & vbLf & "    1 | N | 200 | 1 | L3 | A1",
               "[preview] " & ori & vbLf & "  Specimen = Y" & vbLf & "  ItemCode = A1" & vbLf & "  DocNum = 200" & vbLf & "  LineNum = 1" & vbLf & "  LotNumber = L3" & vbLf & "  | Y | A1 | 200 | 1 | L3")
    End Sub

    Public Sub OriginCertificateNeedsAMatchingTypeAndRows()
        ' The only Origine type lists property 3, which A2 lacks. Selecting both lines must end in
        ' the invalid-parameters message, and no report may be previewed.
        Dim out As String = Run(NewCompany("('1', 'Origine', '3', 'ORI', '" & Report("select 1 where {?ItemCode} = 'none'") & "', '', '', 'N')"),
            "sql insert into ODLN (DocEntry, DocNum, CardCode) values (5, 200, 'C1')",
            "sql insert into IBT1_Link values ('A2', 'L2', 15, 5, 0, 1, 3), ('A1', 'L3', 15, 5, 1, 1, 2)",
            "open 140", "set F_1 8 200", "click F_1 IXVINOR_ImpO", "cell frmPrOrig0 ZeGrid 0 Sélectionner Y", "cell frmPrOrig0 ZeGrid 1 Sélectionner Y",
            "click frmPrOrig0 bPrint")
        Expect(out, "[message] Les paramètres d'impression ne sont pas valides.")
        Refuse(out, "[preview]")
    End Sub

End Module
