' Creates the user tables and fields the add-in reads, routes client menu and item events to their
' form handlers, and turns a batch, an item and a business partner into a report preview.
' PrintDocCertif lists the batches of a document, GetRPTParams picks a report file for each item
' through the VueImpression query, and either PrintStdCertif or a new instance then runs
' PrintCertificat on its own background thread. The shared SBOapp, SBOcomp, SBOforms and AppPath
' must be assigned before any of these methods run. Each constructor call reassigns the shared
' CrystalLibTools. The default constructor also starts a thread that loads Init.rpt only to set
' the database logon.
Imports System.Threading

Public Class ImpressionAnalyse

    ''' <summary>
    ''' Passed to getCrystalTools by every constructor call.
    ''' </summary>
    Public Const AppName As String = "BusinessOne_BA Impressions"
    ''' <summary>
    ''' Shared by every instance and replaced on each construction, so a PrintCertificat thread
    ''' loads its report through whichever tools object was assigned last.
    ''' </summary>
    Public Shared CrystalLibTools As MG2S_CrystalInterface.ICrystalDefinition

#Region "Propriétés Public"

    ''' <summary>
    ''' Shared client, company and forms handles. They are not assigned in this class, but every
    ''' method here uses them.
    ''' </summary>
    Public Shared SBOapp As SAPbouiCOM.Application
    Public Shared SBOcomp As SAPbobsCOM.Company
    Public Shared SBOforms As SAPbouiCOM.Forms

    Public Const HfrmMsgBulle As Integer = 30
    ''' <summary>
    ''' Folder that holds Init.rpt. PrintCertificat appends "\Init.rpt", so the value must not end
    ''' with a backslash.
    ''' </summary>
    Public Shared AppPath As String
    Public colSBOForms As New Collection
    ' VueImpression : Vue SQL qui détermine les paramètres d'impressions (Fichier RPT + Paramètres)
    Public Const VueImpression As String = "SELECT T0.U_UsePartReport 'UsePart',T0.Name as Impression,T0.U_Caract 'Caract', " & _
            " case when isnull(cast(T1.U_StdReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Def, " & vbCrLf & _
            "'STD' as 'Type',   " & vbCrLf & _
            "CASE when isnull(cast(T1.U_StdReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_StdReport AS varchar(8000)),'' ) else isnull(cast(T0.U_StdReport AS varchar(8000)),'' ) end as 'RPT' " & vbCrLf & _
            "FROM [@MG2S_BBA_IMPRTYPE]  T0  " & vbCrLf & _
            "Left JOIN [@MG2S_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
            "Where T0.U_Type='ANA' " & vbCrLf & _
            "union all " & vbCrLf & _
            "SELECT T0.U_UsePartReport 'UsePart',T0.Name as impression,T0.U_Caract,  " & _
            " case when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Définition, " & vbCrLf & _
            "'RDR' as Rapport,   " & vbCrLf & _
            "CASE when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_RDRReport AS varchar(8000)),'' ) else isnull(cast(T0.U_RDRReport AS varchar(8000)),'' ) end as 'Modèle RPT' " & vbCrLf & _
            "FROM [@MG2S_BBA_IMPRTYPE]  T0  " & vbCrLf & _
            "Left JOIN [@MG2S_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
            "Where T0.U_Type='ANA' and CASE when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_RDRReport AS varchar(8000)),'' ) else isnull(cast(T0.U_RDRReport AS varchar(8000)),'' ) end <>'' " & vbCrLf & _
            "union all " & vbCrLf & _
            "SELECT T0.U_UsePartReport 'UsePart',T0.Name as impression,T0.U_Caract,  " & _
            " case when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Définition, " & vbCrLf & _
            "'DLN' as Rapport,   " & vbCrLf & _
            "CASE when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_DLNReport AS varchar(8000)),'' ) else isnull(cast(T0.U_DLNReport AS varchar(8000)),'' ) end as 'Modèle RPT' " & vbCrLf & _
            "FROM [@MG2S_BBA_IMPRTYPE]  T0  " & vbCrLf & _
            "Left JOIN [@MG2S_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and  T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
            "Where T0.U_Type='ANA' and CASE when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_DLNReport AS varchar(8000)),'' ) else isnull(cast(T0.U_DLNReport AS varchar(8000)),'' ) end  <>''"
    ''' <summary>
    ''' Full path of the report to load. Callers set it before starting PrintCertificat, and Init
    ''' mode replaces it with Init.rpt.
    ''' </summary>
    Private FichierRpt As String = Nothing
    ''' <summary>
    ''' BatchNum, CardCode and ItemCode are copied into the matching report parameters only when
    ''' they are not Nothing.
    ''' </summary>
    Private BatchNum As String = Nothing
    Private CardCode As String = Nothing
    Private ItemCode As String = Nothing
    ''' <summary>
    ''' Set by the constructor. When True, PrintCertificat loads Init.rpt, logs on and stops without
    ''' filling parameters or previewing.
    ''' </summary>
    Private Init As Boolean = False
    ' 0 means no document: PrintCertificat then leaves the DOCENTRY parameter as it is.
    Private DocEntry As Integer = 0

#End Region

    ' Espace dans lequel des variables membre privées ou partagées peuvent être déclarées.
#Region "Members"

    ''' <summary>
    ''' Supplies the UDTExists, UDFExists and FormExists checks that CheckInstall relies on.
    ''' </summary>
    Public Shared SBOTools As New MG2S_SBOClass.SBOTools
    Public Shared SBOMenuStrings As New MG2S_SBOClass.SBOTools.MenuStrings
    Public Shared SBOFormStrings As New MG2S_SBOClass.SBOTools.FormStrings()
    ''' <summary>
    ''' Created with the class's shared fields. CheckInstall and InstInfo write progress text to it
    ''' only while it is not Nothing.
    ''' </summary>
    Public Shared fSplash As New frmMessageBulle

#End Region

#Region "Events"

    ''' <summary>
    ''' Acts only on the after-action call (BeforeAction False), once the client has handled the
    ''' menu. The parameters entry opens frmParamImprType. pBubbleEvent is never changed, and errors
    ''' go to the status bar instead of out to the client.
    ''' </summary>
    Public Sub MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.BeforeAction = True Then
                Exit Sub
            End If
            Select Case pEvent.MenuUID
                Case "MG2S_BBA_PARAMIMP"
                    frmParamImprType.Load(Nothing, Nothing, Nothing)
            End Select

        Catch ex As Exception
            SBOapp.SetStatusBarMessage("BusinessOne_BA Impressions : " & ex.Message & " (lors de MenuEvent)", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches on FormTypeEx to the handler that owns that form, passing pBubbleEvent by
    ''' reference so the handler can cancel the client's action. Form types not listed are ignored.
    ''' An exception is reported on the status bar with the form and item IDs.
    ''' </summary>
    Public Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.FormTypeEx
                Case "140", "139"
                    frmDocument.Document_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                Case "65053"
                    frmDetailLot.DetailLot_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                Case "MG2S_ParamImprType"
                    frmParamImprType.ItemEvent(pFormUID, pEvent, pBubbleEvent)
                Case "MG2S_PrOrig"
                    ClsOrigine.ItemEvents(pFormUID, pEvent, pBubbleEvent)
                Case "134"
                    FrmPartenaires.FrmPartenaires_ItemEvent(pFormUID, pEvent, pBubbleEvent)
            End Select

        Catch ex As Exception
            SBOapp.SetStatusBarMessage("ImpressionAnalyses : " & ex.Message & " (Lors de ItemEvent sur FormUID:" & pFormUID & ", ItemUID:" & pEvent.ItemUID & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub FormDataEvents(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

    End Sub

#End Region

    ' Espace dans lequel des fonctions ou des méthodes Sub privées peuvent être déclarées.
#Region " Méthodes Privées "

    ''' <summary>
    ''' Shows progress text on the splash form when one exists, otherwise as a status-bar message of
    ''' error type.
    ''' </summary>
    Private Sub InstInfo(ByVal pStr As String)

        If Not (fSplash Is Nothing) Then
            fSplash.SetInfos(pStr)
        Else
            SBOapp.StatusBar.SetText(pStr, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End If
    End Sub

    ''' <summary>
    ''' Adds each missing user table and field that this code reads, always checking existence
    ''' first, so repeated runs create nothing twice. Any failed Add throws with the DI API's last
    ''' error text, and the remaining steps are skipped. NeedAutoRefresh records whether anything
    ''' was created, which decides whether the wait for the client's metadata refresh follows.
    ''' </summary>
    Public Shared Sub CheckInstall()
        Dim Temoin As SAPbouiCOM.Form
        ' Twelve frames (indexes 0 to 11), cycled on the status bar while the wait loop runs.
        Dim Spinner(11) As String
        Spinner(0) = "[|  ]"
        Spinner(1) = "[/  ]"
        Spinner(2) = "[-  ]"
        Spinner(3) = "[\  ]"
        Spinner(4) = "[ | ]"
        Spinner(5) = "[ / ]"
        Spinner(6) = "[ - ]"
        Spinner(7) = "[ \ ]"
        Spinner(8) = "[  |]"
        Spinner(9) = "[  /]"
        Spinner(10) = "[  -]"
        Spinner(11) = "[  \]"
        Dim SpinnerFrame As Integer = 0
        Dim NeedAutoRefresh As Boolean = False

        ' Automatic metadata refresh stays off while tables and fields are added. It is switched
        ' back on only by the later statements on the normal path.
        SBOapp.MetadataAutoRefresh = False
        If Not SBOTools.UDTExists("MG2S_BBA_IMPRTYPE") Then
            Dim oDBUT As SAPbobsCOM.UserTablesMD
            Dim res As Integer
            ' bott_NoObject creates a plain user table with no registered business object.
            oDBUT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oDBUT.TableName = "MG2S_BBA_IMPRTYPE"
            oDBUT.TableDescription = "BBA : Type d'impression"
            oDBUT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            res = oDBUT.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer la table MG2S_BBA_IMPRTYPE : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If

        End If
        ' Holds either "*" or a comma-separated list of item property numbers. GetRPTParams turns
        ' this into QryGroup filters.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRTYPE", "Caract") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRTYPE"
            oUserField.Name = "Caract"
            oUserField.Description = "Caractéristiques"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 250
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'Caract' pour la table 'MG2S_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        ' Only two valid values. ValidValues.Add commits the first pair and opens a new entry,
        ' which receives the second pair before the field is added. VueImpression keeps only ANA
        ' rows.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRTYPE", "Type") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRTYPE"
            oUserField.Name = "Type"
            oUserField.Description = "Type de certificat"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            oUserField.ValidValues.Value = "ANA"
            oUserField.ValidValues.Description = "Certificat d'analyse"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "ORI"
            oUserField.ValidValues.Description = "Certificat d'origine"
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'Type' pour la table 'MG2S_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        ' Memo fields with the link subtype hold report file paths. StdReport, RDRReport and
        ' DLNReport are chosen by report type in VueImpression.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRTYPE", "StdReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRTYPE"
            oUserField.Name = "StdReport"
            oUserField.Description = "Rapport standard"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'StdReport' pour la table 'MG2S_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        If Not SBOTools.UDFExists("MG2S_BBA_IMPRTYPE", "RDRReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRTYPE"
            oUserField.Name = "RDRReport"
            oUserField.Description = "Rapport standard (Commande)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'RDRReport' pour la table 'MG2S_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        If Not SBOTools.UDFExists("MG2S_BBA_IMPRTYPE", "DLNReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRTYPE"
            oUserField.Name = "DLNReport"
            oUserField.Description = "Rapport standard (Livraison)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'DLNReport' pour la table 'MG2S_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        ' A value of 'Y' lets VueImpression join a per-partner row from MG2S_BBA_IMPRPART.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRTYPE", "UsePartReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRTYPE"
            oUserField.Name = "UsePartReport"
            oUserField.Description = "Autorise rapport partenaire"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'UsePartReport' pour la table 'MG2S_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        'PARTENAIRES
        If Not SBOTools.UDTExists("MG2S_BBA_IMPRPART") Then
            ' Per-partner overrides. VueImpression matches U_Type against the type's Name and
            ' U_CardCode against the requested partner.
            Dim oDBUT As SAPbobsCOM.UserTablesMD
            Dim res As Integer
            oDBUT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oDBUT.TableName = "MG2S_BBA_IMPRPART"
            oDBUT.TableDescription = "BBA : Impression partenaire"
            oDBUT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            res = oDBUT.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer la table MG2S_BBA_IMPRPART : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If

        End If

        ' Size 30 is meant to hold the Name of an MG2S_BBA_IMPRTYPE row, which the view's join
        ' compares it to.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRPART", "Type") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRPART"
            oUserField.Name = "Type"
            oUserField.Description = "Type d'impression"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 30
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'Type' pour la table 'MG2S_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        ' Compared with the quoted partner code substituted into VueImpression.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRPART", "CardCode") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRPART"
            oUserField.Name = "CardCode"
            oUserField.Description = "Code partenaire"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 100
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'CardCode' pour la table 'MG2S_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        ' When these partner report fields are not empty, they take the place of the type's report
        ' of the same kind.
        If Not SBOTools.UDFExists("MG2S_BBA_IMPRPART", "StdReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRPART"
            oUserField.Name = "StdReport"
            oUserField.Description = "Rapport standard"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'StdReport' pour la table 'MG2S_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        If Not SBOTools.UDFExists("MG2S_BBA_IMPRPART", "RDRReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRPART"
            oUserField.Name = "RDRReport"
            oUserField.Description = "Rapport standard (Commande)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'RDRReport' pour la table 'MG2S_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        If Not SBOTools.UDFExists("MG2S_BBA_IMPRPART", "DLNReport") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBA_IMPRPART"
            oUserField.Name = "DLNReport"
            oUserField.Description = "Rapport standard (Livraison)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'DLNReport' pour la table 'MG2S_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        'PARAMETRES
        If Not SBOTools.UDTExists("MG2S_BBAPARAMS") Then
            ' Settings table. PrintCertificat reads only the first row that its query returns.
            Dim oDBUT As SAPbobsCOM.UserTablesMD
            Dim res As Integer
            oDBUT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oDBUT.TableName = "MG2S_BBAPARAMS"
            oDBUT.TableDescription = "BBA : Paramètres"
            oDBUT.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            res = oDBUT.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer la table MG2S_BBAPARAMS : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If

        End If

        If Not SBOTools.UDFExists("MG2S_BBAPARAMS", "NbCarItems") Then
            Dim oUserField As SAPbobsCOM.UserFieldsMD
            Dim res As Integer
            oUserField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserField.TableName = "MG2S_BBAPARAMS"
            oUserField.Name = "NbCarItems"
            oUserField.Description = "Nombre de caractères par article"
            ' Read by PrintCertificat as the report's NbCarItem parameter.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            res = oUserField.Add()
            If res <> 0 Then
                Throw New System.Exception("Impossible de créer le champ 'NbCarItems' pour la table 'MG2S_BBAPARAMS' : " & SBOcomp.GetLastErrorDescription)
            Else
                NeedAutoRefresh = True
            End If
        End If

        ' Only when something was created: a hidden form is placed off-screen, and metadata
        ' refresh is turned back on. The client then asks to close all windows, which closes this
        ' form too. The loop waits for that, blocking this thread; when the user answers no, no
        ' window closes, so the wait ends after two minutes and the form is closed here.
        If NeedAutoRefresh Then
            Temoin = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed)
            Temoin.Top = 8000
            Temoin.Left = 8000
            If Not fSplash Is Nothing Then
                fSplash.SetInfos("Initialisation de BusinessOne_BA Impressions..." & vbCrLf & "Attente de la notification de SBO...")
            End If
            SBOapp.StatusBar.SetText("BusinessOne_BA Impressions : ATTENTION : Merci de patienter et de cliquer sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & Spinner(SpinnerFrame), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            SBOapp.MetadataAutoRefresh = True
            Dim Limite As Date = Now.AddMinutes(2)
            While SBOTools.FormExists("frmTemoin") AndAlso Now < Limite
                SpinnerFrame += 1
                ' Wraps the frame index from 11 back to 0. At 250 ms per pass, one cycle takes
                ' about 3 seconds, and the two-minute limit allows about 480 passes.
                If SpinnerFrame > Spinner.Length - 1 Then
                    SpinnerFrame = 0
                End If
                SBOapp.StatusBar.SetText("BusinessOne_BA Impressions : ATTENTION : Merci de patienter et de cliquer sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & Spinner(SpinnerFrame), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                System.Threading.Thread.Sleep(250)
            End While
            If SBOTools.FormExists("frmTemoin") Then Temoin.Close()
            If Not fSplash Is Nothing Then
                fSplash.SetInfos("Initialisation de BusinessOne_BA Impressions..." & vbCrLf & "Fin de l'initialisation...")
            End If
            SBOapp.StatusBar.SetText("BusinessOne_BA Impressions : Modifications de la structure de la base de données terminées.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            ' Opens the print-type parameters form once the new structure is in place.
            Call frmParamImprType.Load(Nothing, Nothing, Nothing)
        End If

        ' Also restores the refresh setting when nothing was created and the wait block was
        ' skipped.
        SBOapp.MetadataAutoRefresh = True
    End Sub

    ''' <summary>
    ''' Builds a single batch XML holding only the menus that are missing, and loads it only when at
    ''' least one was added. The popup (Type 2) is appended before its string entry (Type 1), so the
    ''' child can attach to a parent created in the same batch. If only the child is missing, it
    ''' attaches to the existing popup.
    ''' </summary>
    Public Sub InitMenu()

        Dim ToAdd As Boolean = False
        Dim oXml As String = "<Application>"
        'BusinessOne_BA Impressions
        oXml &= "<Menus><action type=""add"">"
        If Not SBOapp.Menus.Exists("MG2S_BBA_Definition") Then
            oXml &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43525"" String=""Bulletins d'Analyses"" Type=""2"" UniqueID=""MG2S_BBA_Definition""></Menu>"
            ToAdd = True
        End If
        If Not SBOapp.Menus.Exists("MG2S_BBA_PARAMIMP") Then
            ToAdd = True
            oXml &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_BBA_Definition"" String=""Paramètres d'impressions"" Type=""1"" UniqueID=""MG2S_BBA_PARAMIMP""></Menu>"
        End If
        oXml &= "</action></Menus>"
        oXml &= "</Application>"
        If ToAdd Then
            SBOapp.LoadBatchActions(oXml)
        End If

    End Sub

    Public Shared Function CheckCardCode(ByVal cardCode As String) As Boolean
        Dim oRs As SAPbobsCOM.Recordset

        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRs.DoQuery("Select [@MG2S_PARAMIMP] .* from OCRD inner join [@MG2S_PARAMIMP] on code='1' where CardCode='" & Replace(cardCode, "'", "''") & "' and (len(cast(U_MG2S_Type1 as varchar))>0 or  isnull(U_Type1,'')='') ")
        If Not oRs.EoF Then Return True
        oRs.DoQuery("Select [@MG2S_PARAMIMP] .* from OCRD inner join [@MG2S_PARAMIMP] on code='1' where CardCode='" & Replace(cardCode, "'", "''") & "' and (len(cast(U_MG2S_Type2 as varchar))>0 or  isnull(U_Type2,'')='') ")
        If Not oRs.EoF Then Return True
        Return False

    End Function

    ' Renvoi les paramètres d'impressions (Fichier RPT + paramètres)
    Private Shared Function GetRPTParams(ByVal pCardCode As String, ByVal pItemCode As String, ByVal pType As String) As Hashtable
        ' Returns the first view row, in the order the query yields them, whose Caract filter
        ' matches the item. The Hashtable carries TYPE (the type's Name) and RPT (the report
        ' path). Nothing means no row matched, or an error occurred and was shown in a message
        ' box.
        Try
            Dim strSQL As String
            Dim FirstGroup As Boolean
            Dim lstCaract As String
            Dim bgrProduit As SAPbobsCOM.Recordset, bgrImpression As SAPbobsCOM.Recordset
            Dim Caract As Integer
            Dim i As Integer
            bgrProduit = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            bgrImpression = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            FirstGroup = True
            ' The view unions three row sets of ANA types, tagged STD, RDR and DLN in the Type
            ' column. Each takes the partner's report when UsePartReport is 'Y' and the partner
            ' row has one, and otherwise the type's own report. Def is 'SPE' or 'STD' accordingly.
            ' RDR and DLN rows with no report at all are dropped, but STD rows are kept. Column
            ' names come from the first branch. The partner code has its quotes doubled, and pType
            ' is compared with Type.
            bgrImpression.DoQuery("Select * from (" & VueImpression.Replace("@CardCode", Replace(pCardCode, "'", "''")) & ")V where Type='" & pType & "' ")
            While Not bgrImpression.EoF
                ' The base query returns a row only if the item exists. With Caract "*", that
                ' existence is the whole test.
                strSQL = "Select 1 from OITM where ItemCode ='" & MG2S_ClassLib.Objets.StrClean(pItemCode) & "' "
                lstCaract = bgrImpression.Fields.Item("CARACT").Value.ToString
                If lstCaract <> "*" Then
                    ' FirstGroup is shared across rows, so it is reset before each list is turned
                    ' into SQL.
                    FirstGroup = True
                    ' Example: Caract "3,7,x" adds " and ( QryGroup3='Y' or QryGroup7='Y' )", and
                    ' the "x" is skipped. A list with no parsable number gets " and 1=2", so that
                    ' row can never match.
                    For i = 0 To lstCaract.Split(","c).Length - 1
                        If Integer.TryParse(lstCaract.Split(","c)(i), Caract) Then
                            If FirstGroup Then
                                strSQL &= " and ( "
                                FirstGroup = False
                            Else
                                strSQL &= " or "
                            End If
                            strSQL &= " QryGroup" & Caract.ToString & "='Y' "
                        End If
                    Next
                    If FirstGroup Then
                        strSQL &= " and 1=2"
                    Else
                        strSQL &= " )"
                    End If
                End If
                ' Any returned row means the item satisfies this type's filter, so the search
                ' stops at the first match.
                bgrProduit.DoQuery(strSQL)
                If Not bgrProduit.EoF Then
                    Dim params As Hashtable
                    params = New Hashtable
                    params.Add("TYPE", bgrImpression.Fields.Item("Impression").Value.ToString)
                    params.Add("RPT", bgrImpression.Fields.Item("RPT").Value.ToString)
                    Return params
                End If
                bgrImpression.MoveNext()
            End While

            Return Nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the batches of one document, keeping batch and item pairs whose summed quantity is
    ''' above zero. DocType 17 selects Direction=2 rows, and any other type selects
    ''' Direction&lt;&gt;2. DocType 15 looks up DLN reports, and everything else looks up RDR. A
    ''' non-numeric DocEntry makes CInt throw, and the error is shown in a message box.
    ''' </summary>
    Public Shared Sub PrintDocCertif(ByVal DocType As Integer, ByVal DocEntry As String, ByVal pCardCode As String)
        Try
            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            'Lot
            rs.DoQuery("SELECT BatchNum,ItemCode FROM IBT1_Link WHERE " & IIf(DocType = 17, "Direction=2 ", "Direction<>2 ") & "and BaseType=" & DocType.ToString & " AND BaseEntry=" & CInt(DocEntry).ToString & " group by BatchNum,ItemCode having Sum(Quantity)>0 ")
            If rs.EoF Then
                SBOapp.SetStatusBarMessage("Le document ne contient pas de lot", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            'Produit
            Dim type As String
            type = "RDR"
            If DocType = 15 Then type = "DLN"
            While Not rs.EoF
                Dim varBatchNum As String
                Dim varItemCode As String
                Dim rpt As System.Collections.Hashtable
                ' Columns are read by position: 0 is BatchNum and 1 is ItemCode, as selected
                ' above.
                varBatchNum = rs.Fields.Item(0).Value
                varItemCode = rs.Fields.Item(1).Value
                rpt = GetRPTParams(pCardCode, varItemCode, type)
                ' With no report of the document's kind, the batch falls back to the STD report.
                ' That path shows a message if no STD report matches either.
                If rpt Is Nothing Then
                    PrintStdCertif(varBatchNum, pCardCode, varItemCode)
                Else

                    ' pInit False avoids starting a second init thread. Each batch gets its own
                    ' instance and thread, so several previews can run at once.
                    Dim cert As ImpressionAnalyse = New ImpressionAnalyse(False)
                    cert.ItemCode = varItemCode
                    cert.BatchNum = varBatchNum
                    cert.FichierRpt = rpt("RPT")
                    cert.DocEntry = CInt(DocEntry)
                    cert.CardCode = pCardCode
                    Dim threadCertif As Thread
                    threadCertif = New Thread(AddressOf cert.PrintCertificat)
                    threadCertif.IsBackground = True
                    threadCertif.Start()
                End If
                rs.MoveNext()
            End While

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Prints with the STD report row that matches the item. pIgnoreError suppresses the message
    ''' when no row matches. DocEntry stays 0 here, so the report's DOCENTRY parameter is left
    ''' unchanged.
    ''' </summary>
    Public Shared Sub PrintStdCertif(ByVal pBatchNum As String, ByVal pCardCode As String, ByVal pItemCode As String, Optional ByVal pIgnoreError As Boolean = False)
        Dim rpt As String
        Dim cert As ImpressionAnalyse
        Dim draw As System.Threading.Thread
        Try
            Dim params As System.Collections.Hashtable
            params = GetRPTParams(pCardCode, pItemCode, "STD")
            If params Is Nothing Then
                If Not pIgnoreError Then
                    SBOapp.MessageBox("Le numéro de lot " & pBatchNum & " n'est pas identifié comme ayant un type d'impression associé.")
                End If
                Exit Sub
            Else
                rpt = params.Item("RPT")
            End If

            cert = New ImpressionAnalyse(False)
            cert.ItemCode = pItemCode
            cert.BatchNum = pBatchNum
            cert.FichierRpt = rpt
            cert.CardCode = pCardCode

            ' The background thread does not keep the process alive on exit, and this method
            ' returns before the preview opens.
            draw = New System.Threading.Thread(AddressOf cert.PrintCertificat)
            draw.IsBackground = True
            draw.Start()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on a background thread. It reads the character count setting, loads the report, logs it
    ''' on with trusted or SQL credentials according to the company connection, fills the known
    ''' parameters and previews the report.
    ''' </summary>
    Public Sub PrintCertificat()
        Dim NbCharLigne As Integer = 0
        Dim bgrCertif As SAPbobsCOM.Recordset
        Dim cr As MG2S_CrystalInterface.ICrystalDefinition.ICrystalReport = Nothing
        Dim strName As String
        Try

            bgrCertif = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' If the settings table has no row, NbCharLigne stays 0, and that value is still
            ' passed to NBCARITEM.
            bgrCertif.DoQuery("Select * from [@MG2S_BBAPARAMS]")
            If Not bgrCertif.EoF Then
                NbCharLigne = bgrCertif.Fields.Item("U_NbCarItems").Value
            End If

            If Init = True Then
                FichierRpt = AppPath & "\Init.rpt"
            End If
            cr = CrystalLibTools.loadreport(FichierRpt)

            ' A trusted connection logs on with Windows credentials. Otherwise the shared SQL
            ' login and password from SBOTools are used.
            If SBOcomp.UseTrusted Then
                cr.setTrustedLogon(SBOcomp.Server, SBOcomp.CompanyDB, True)
            Else
                cr.setLogon(SBOcomp.Server, SBOcomp.CompanyDB, MG2S_SBOClass.SBOTools.SQLLogin, MG2S_SBOClass.SBOTools.SQLPassword)
            End If
            ' Init mode stops here, after loading and logging on.
            If Init = True Then
                Exit Sub
            End If
            ' Report parameter names are upper-cased before matching, so "BatchNum" and "batchnum"
            ' both match. Parameters with other names, and fields still Nothing, keep whatever
            ' value the report has.
            For Each strName In cr.Params
                Dim strNameCase As String = strName.ToUpper
                Select Case strNameCase
                    Case "BATCHNUM"
                        If Not BatchNum Is Nothing Then cr.ParamValue(strName) = BatchNum
                    Case "ITEMCODE"
                        If Not ItemCode Is Nothing Then cr.ParamValue(strName) = ItemCode
                    Case "CARDCODE"
                        If Not CardCode Is Nothing Then cr.ParamValue(strName) = CardCode
                    Case "NBCARITEM"
                        cr.ParamValue(strName) = NbCharLigne
                    Case "DOCENTRY"
                        If Not DocEntry = 0 Then cr.ParamValue(strName) = DocEntry
                End Select
            Next
            cr.Preview()
        Catch ex As Exception
            ' The stack trace is included because this runs on a worker thread, where the caller
            ' never sees the exception.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Edition du certificat")
        Finally
            ' The loaded report is released in Init mode and after an error too.
            If cr IsNot Nothing Then cr.Dispose()
        End Try
    End Sub

#End Region
#Region " Constructeur et destructeur de la classe "
    ''' <summary>
    ''' Assigns the shared CrystalLibTools on every construction. With the default pInit True, it
    ''' also starts a background PrintCertificat that only loads Init.rpt and logs on.
    ''' </summary>
    Public Sub New(Optional ByVal pInit As Boolean = True)
        Me.Init = pInit
        CrystalLibTools = MG2S_CrystalTools.Tools.getCrystalTools(AppName)
        If pInit Then
            Dim draw As System.Threading.Thread
            draw = New System.Threading.Thread(AddressOf PrintCertificat)
            draw.IsBackground = True
            draw.Start()
        End If
    End Sub

#End Region

End Class
