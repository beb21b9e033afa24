' Stand-in for the client's UI API (SAPbouiCOM): forms are plain objects, and a console client
' plays the user. It reads one command a line from standard input and runs each one on the thread
' of the add-on's message loop, where the client's events arrive.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

Namespace SAPbouiCOM

    Public Enum BoEventTypes
        et_ITEM_PRESSED = 1
        et_DOUBLE_CLICK = 7
        et_VALIDATE = 10
        et_FORM_LOAD = 16
        et_FORM_CLOSE = 17
        et_FORM_RESIZE = 20
    End Enum

    Public Enum BoAppEventTypes
        aet_ShutDown = 1
    End Enum

    Public Enum BoMessageTime
        bmt_Short
        bmt_Medium
    End Enum

    Public Enum BoStatusBarMessageType
        smt_Warning
        smt_Error
        smt_Success
    End Enum

    Public Enum BoFormItemTypes
        it_BUTTON = 4
        it_EDIT = 16
        it_CHECK_BOX = 121
        it_GRID = 128
    End Enum

    Public Enum BoFormTypes
        ft_Fixed
    End Enum

    Public Enum BoFormMode
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
    End Enum

    Public Class ItemEvent
        Public FormUID As String
        Public FormTypeEx As String
        Public EventType As BoEventTypes
        Public BeforeAction As Boolean
        Public ItemUID As String
        Public ColUID As String
        Public Row As Integer
        Public ItemChanged As Boolean
    End Class

    Public Class MenuEvent
        Public MenuUID As String
        Public BeforeAction As Boolean
    End Class

    ''' <summary>The client raises no data event here.</summary>
    Public Class BusinessObjectInfo
    End Class

    Public Class SboGuiApi
        Private App As Application

        Public Sub Connect(ByVal connectionString As String)
            ' The string is opened here as the path of the company's SQLite database; the UI API
            ' takes it as the connection string the client passes to the add-on, and connects to
            ' the running client.
            App = New Application(connectionString)
        End Sub

        Public Function GetApplication() As Application
            Return App
        End Function
    End Class

    Public Class ClientCompany
        Private ReadOnly DI As SAPbobsCOM.Company

        Friend Sub New(ByVal pDI As SAPbobsCOM.Company)
            DI = pDI
        End Sub

        Public Function GetDICompany() As SAPbobsCOM.Company
            Return DI
        End Function
    End Class

    Public Class Application
        Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event AppEvent(ByVal EventType As BoAppEventTypes)

        Public ReadOnly Company As ClientCompany
        Public ReadOnly Forms As Forms
        Public ReadOnly Menus As New Menus
        Public ReadOnly StatusBar As New StatusBar
        ' Created on the add-on's main thread: the console hands it every command.
        Private ReadOnly Invoker As New System.Windows.Forms.Control
        Private FormCount As Integer

        Friend Sub New(ByVal connectionString As String)
            Company = New ClientCompany(New SAPbobsCOM.Company(connectionString))
            Forms = New Forms(Me)
            Invoker.CreateControl()
            ' The user types and reads UTF-8, whatever the machine's locale.
            Console.InputEncoding = New Text.UTF8Encoding(False)
            Console.OutputEncoding = New Text.UTF8Encoding(False)
            Dim reader As New Thread(AddressOf ReadCommands)
            reader.IsBackground = True
            reader.Start()
        End Sub

        ''' <summary>Set to True after tables or fields were added, it closes every open form.</summary>
        Public WriteOnly Property MetadataAutoRefresh As Boolean
            Set(ByVal value As Boolean)
                If value AndAlso Company.GetDICompany().MetadataChanged Then
                    Company.GetDICompany().MetadataChanged = False
                    For Each f In Forms.List.ToArray()
                        f.Close()
                    Next
                End If
            End Set
        End Property

        Public Sub SetStatusBarMessage(ByVal text As String, Optional ByVal seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal isError As Boolean = True)
            ' Prints the text only: seconds and isError are ignored, where the client shows it in
            ' its status bar for that time, marked as an error when isError is True.
            Console.WriteLine("[status] " & text)
        End Sub

        ''' <summary>With more than one button, the next input line is the answer (empty: the default).</summary>
        Public Function MessageBox(ByVal text As String, Optional ByVal defaultButton As Integer = 1, Optional ByVal button1 As String = "Ok", Optional ByVal button2 As String = "", Optional ByVal button3 As String = "") As Integer
            Dim buttons As String() = {button1, button2, button3}.Where(Function(b) b <> "").ToArray()
            Console.WriteLine("[message] " & text)
            For i = 0 To buttons.Length - 1
                Console.WriteLine("  " & (i + 1).ToString & ": " & buttons(i))
            Next
            ' With fewer than two buttons it returns 1 at once, without waiting for input; the
            ' client's message box stays open until the user presses a button.
            If buttons.Length < 2 Then Return 1
            Dim answer As Integer
            ' A number outside the buttons shown, such as 5 with two buttons, is returned as
            ' typed; the client only returns the number of a button it showed.
            Return If(Integer.TryParse(Console.ReadLine(), answer), answer, defaultButton)
        End Function

        ''' <summary>
        ''' Empty body: no keys reach any form, whereas the client sends the keystrokes to its
        ''' active window.
        ''' </summary>
        Public Sub SendKeys(ByVal keys As String)
        End Sub

        ''' <summary>Adds the menus and the forms of the XML: form, user data sources, data tables, items.</summary>
        Public Sub LoadBatchActions(ByVal xml As String)
            Dim doc As New XmlDocument
            doc.LoadXml(xml)
            For Each m As XmlElement In doc.SelectNodes("/Application/Menus/action/Menu")
                Menus.Ids.Add(m.GetAttribute("UniqueID"))
            Next
            For Each f As XmlElement In doc.SelectNodes("/Application/forms/action/form")
                Forms.List.Add(New Form(Me, f))
            Next
        End Sub

        Friend Sub CloseForm(ByVal f As Form)
            ' The form is still there for the after-event's handlers.
            If Raise(f, BoEventTypes.et_FORM_CLOSE, True) Then
                Raise(f, BoEventTypes.et_FORM_CLOSE, False)
                Forms.List.Remove(f)
            End If
        End Sub

        Private Function Raise(ByVal f As Form, ByVal type As BoEventTypes, ByVal before As Boolean, Optional ByVal item As String = "", Optional ByVal col As String = "", Optional ByVal row As Integer = -1) As Boolean
            ' ItemChanged is True on every validate event here, even when the value typed equals
            ' the old one; the client sets it only when the item's value changed.
            Dim ev As New SAPbouiCOM.ItemEvent With {.FormUID = f.UniqueID, .FormTypeEx = f.TypeEx, .EventType = type, .BeforeAction = before,
                                                     .ItemUID = item, .ColUID = col, .Row = row, .ItemChanged = (type = BoEventTypes.et_VALIDATE)}
            Dim bubble As Boolean = True
            RaiseEvent ItemEvent(f.UniqueID, ev, bubble)
            Return bubble
        End Function

        ''' <summary>Typing into an item puts an OK-mode form into update mode, then leaves the item.</summary>
        Private Sub TypeInto(ByVal f As Form, ByVal it As Item, Optional ByVal col As String = "", Optional ByVal row As Integer = -1)
            If it.AffectsFormMode AndAlso f.Mode = BoFormMode.fm_OK_MODE Then f.Mode = BoFormMode.fm_UPDATE_MODE
            If Raise(f, BoEventTypes.et_VALIDATE, True, it.UniqueID, col, row) Then Raise(f, BoEventTypes.et_VALIDATE, False, it.UniqueID, col, row)
        End Sub

        Private Sub ReadCommands()
            ' No command runs before the add-on has started its message loop.
            Do Until CBool(Invoker.Invoke(New Func(Of Boolean)(Function() System.Windows.Forms.Application.MessageLoop)))
                Thread.Sleep(50)
            Loop
            Dim line As String = Console.ReadLine()
            Do Until line Is Nothing OrElse line.Trim() = "quit"
                Dim command As String = line.Trim()
                If command <> "" Then Invoker.Invoke(New Action(Sub() Execute(command)))
                line = Console.ReadLine()
            Loop
            MG2S_CrystalTools.Tools.WaitForPreviews()
            Invoker.Invoke(New Action(Sub() RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)))
        End Sub

        Private Sub Execute(ByVal line As String)
            Dim a As String() = (From m As Match In Regex.Matches(line, """([^""]*)""|\S+") Select If(m.Groups(1).Success, m.Groups(1).Value, m.Value)).ToArray()
            Try
                Select Case a(0)
                    Case "sql"
                        Dim rs As New SAPbobsCOM.Recordset(Company.GetDICompany())
                        rs.DoQuery(line.Substring(3))
                        Console.WriteLine(If(rs.Data.Columns.Count = 0, "ok", String.Join(" | ", rs.Data.Columns)))
                        For Each row In rs.Data.Values
                            Console.WriteLine(String.Join(" | ", row))
                        Next
                    Case "menu"
                        If Not Menus.Ids.Contains(a(1)) Then Throw New ArgumentException("Unknown menu " & a(1))
                        Dim bubble As Boolean = True
                        RaiseEvent MenuEvent(New SAPbouiCOM.MenuEvent With {.MenuUID = a(1), .BeforeAction = True}, bubble)
                        If bubble Then RaiseEvent MenuEvent(New SAPbouiCOM.MenuEvent With {.MenuUID = a(1)}, bubble)
                    Case "open"
                        Dim srf As IO.Stream = GetType(Application).Assembly.GetManifestResourceStream(a(1) & ".srf")
                        If srf Is Nothing Then Throw New ArgumentException("Unknown form type " & a(1))
                        Dim doc As New XmlDocument
                        doc.Load(srf)
                        FormCount += 1
                        Dim uid As String = "F_" & FormCount.ToString
                        doc.SelectSingleNode("/Application/forms/action/form/@uid").Value = uid
                        LoadBatchActions(doc.InnerXml)
                        Console.WriteLine(uid)
                        Raise(Forms.Item(uid), BoEventTypes.et_FORM_LOAD, False)
                    Case "set"
                        Dim it As Item = Forms.Item(a(1)).Items.Item(a(2))
                        CType(it.Specific, EditText).Value = a(3)
                        TypeInto(Forms.Item(a(1)), it)
                    Case "cell"
                        Dim it As Item = Forms.Item(a(1)).Items.Item(a(2))
                        CType(it.Specific, Grid).DataTable.SetValue(a(4), CInt(a(3)), a(5))
                        TypeInto(Forms.Item(a(1)), it, a(4), CInt(a(3)))
                    Case "click"
                        Dim f As Form = Forms.Item(a(1))
                        Dim it As Item = f.Items.Item(a(2))
                        If Not it.Enabled Then Throw New InvalidOperationException("Item " & a(2) & " is disabled")
                        Dim closes As Boolean = a(2) = "2" OrElse (a(2) = "1" AndAlso f.Mode = BoFormMode.fm_OK_MODE)
                        If Raise(f, BoEventTypes.et_ITEM_PRESSED, True, a(2)) Then
                            If a(2) = "1" Then f.Mode = BoFormMode.fm_OK_MODE
                            Raise(f, BoEventTypes.et_ITEM_PRESSED, False, a(2))
                            If closes AndAlso Forms.List.Contains(f) Then f.Close()
                        End If
                    Case "dblclick"
                        Dim f As Form = Forms.Item(a(1))
                        f.Items.Item(a(2))
                        If Raise(f, BoEventTypes.et_DOUBLE_CLICK, True, a(2), a(4), CInt(a(3))) Then Raise(f, BoEventTypes.et_DOUBLE_CLICK, False, a(2), a(4), CInt(a(3)))
                    Case "close"
                        Forms.Item(a(1)).Close()
                    Case "show"
                        Show(Forms.Item(a(1)))
                    Case "forms"
                        For Each f In Forms.List
                            Console.WriteLine(f.UniqueID & " | " & f.TypeEx & " | " & f.Title)
                        Next
                    Case Else
                        Throw New ArgumentException("Unknown command " & a(0))
                End Select
            Catch ex As Exception
                Console.WriteLine("[error] " & ex.Message)
            End Try
        End Sub

        ''' <summary>Title, pane, mode, the items of this pane, user data sources and grid rows.</summary>
        Private Sub Show(ByVal f As Form)
            Console.WriteLine(f.UniqueID & " """ & f.Title & """ pane " & f.PaneLevel.ToString & " " & f.Mode.ToString)
            For Each it In f.Items.List.Where(Function(i) (i.FromPane = 0 AndAlso i.ToPane = 0) OrElse (i.FromPane <= f.PaneLevel AndAlso f.PaneLevel <= i.ToPane))
                Dim text As String = If(it.Enabled, "", " (disabled)")
                If TypeOf it.Specific Is Button Then text = " [" & it.Specific.Caption & "]" & text
                If TypeOf it.Specific Is CheckBox Then text = " " & it.Specific.Caption & text
                If TypeOf it.Specific Is EditText Then text &= " = " & it.Specific.Value
                Console.WriteLine("  " & it.UniqueID & text)
                If TypeOf it.Specific Is Grid Then
                    Dim table As DataTable = it.Specific.DataTable
                    Console.WriteLine("    # | " & String.Join(" | ", table.Columns))
                    For row = 0 To table.Rows.Count - 1
                        Console.WriteLine("    " & row.ToString & " | " & String.Join(" | ", table.Rows(row)))
                    Next
                End If
            Next
            For Each source In f.DataSources.UserDataSources
                Console.WriteLine("  @" & source.Key & " = " & source.Value.ValueEx)
            Next
        End Sub
    End Class

    Public Class StatusBar
        Public Sub SetText(ByVal text As String, Optional ByVal seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            ' Prints the text only; seconds and type are ignored, while the client shows the
            ' message in its status bar with an icon for its type.
            Console.WriteLine("[status] " & text)
        End Sub
    End Class

    Public Class Menus
        Friend ReadOnly Ids As New HashSet(Of String)

        Public Function Exists(ByVal uid As String) As Boolean
            Return Ids.Contains(uid)
        End Function
    End Class

    Public Class Forms
        Friend ReadOnly List As New List(Of Form)
        Private ReadOnly App As Application

        Friend Sub New(ByVal pApp As Application)
            App = pApp
        End Sub

        Public Function Item(ByVal uid As Object) As Form
            Dim found As Form = List.Find(Function(f) f.UniqueID = uid)
            If found Is Nothing Then Throw New ArgumentException("Form " & uid & " not found")
            Return found
        End Function

        Public Function Add(ByVal formType As String, ByVal borderStyle As BoFormTypes) As Form
            Dim f As New Form(App, formType, formType)
            List.Add(f)
            Return f
        End Function
    End Class

    Public Class Form
        Private ReadOnly App As Application
        Public ReadOnly UniqueID As String
        Public ReadOnly TypeEx As String
        Public Title As String = ""
        Public Left As Integer
        Public Top As Integer
        Public Width As Integer
        Public Height As Integer
        Public PaneLevel As Integer = 1
        Public Mode As BoFormMode = BoFormMode.fm_OK_MODE
        Public ReadOnly Items As New Items
        Public ReadOnly DataSources As New DataSources

        Friend Sub New(ByVal pApp As Application, ByVal uid As String, ByVal type As String)
            App = pApp
            UniqueID = uid
            TypeEx = type
        End Sub

        Friend Sub New(ByVal pApp As Application, ByVal x As XmlElement)
            Me.New(pApp, x.GetAttribute("uid"), x.GetAttribute("FormType"))
            Title = x.GetAttribute("title")
            Left = Val(x.GetAttribute("left"))
            Top = Val(x.GetAttribute("top"))
            Width = Val(x.GetAttribute("client_width"))
            Height = Val(x.GetAttribute("client_height"))
            PaneLevel = Math.Max(1, Val(x.GetAttribute("pane")))
            For Each d As XmlElement In x.SelectNodes("datasources/userdatasources/action/datasource")
                DataSources.UserDataSources.Add(d.GetAttribute("uid"), New UserDataSource)
            Next
            For Each d As XmlElement In x.SelectNodes("datasources/DataTables/DataTable")
                DataSources.DataTables.Add(d.GetAttribute("Uid"), New DataTable(pApp.Company.GetDICompany()))
            Next
            For Each i As XmlElement In x.SelectNodes("items/action/item")
                Items.List.Add(New Item(Me, i))
            Next
        End Sub

        Public Sub Close()
            App.CloseForm(Me)
        End Sub
    End Class

    Public Class DataSources
        Public ReadOnly UserDataSources As New Dictionary(Of String, UserDataSource)
        Friend ReadOnly DataTables As New Dictionary(Of String, DataTable)
    End Class

    Public Class UserDataSource
        Public ValueEx As String = ""
    End Class

    Public Class Items
        Friend ReadOnly List As New List(Of Item)

        Public Function Add(ByVal uid As String, ByVal type As BoFormItemTypes) As Item
            If List.Exists(Function(i) i.UniqueID = uid) Then Throw New ArgumentException("Item " & uid & " already exists")
            Dim it As New Item(uid, type)
            List.Add(it)
            Return it
        End Function

        Public Function Item(ByVal uid As Object) As Item
            Dim found As Item = List.Find(Function(i) i.UniqueID = uid)
            If found Is Nothing Then Throw New ArgumentException("Item " & uid & " not found")
            Return found
        End Function
    End Class

    Public Class Item
        Public ReadOnly UniqueID As String
        Public ReadOnly Specific As Object
        Public Left As Integer
        Public Top As Integer
        Public Width As Integer
        Public Height As Integer
        Public FromPane As Integer
        Public ToPane As Integer
        Public Enabled As Boolean = True
        Public AffectsFormMode As Boolean = True

        Friend Sub New(ByVal uid As String, ByVal type As BoFormItemTypes)
            UniqueID = uid
            Select Case type
                Case BoFormItemTypes.it_BUTTON : Specific = New Button
                Case BoFormItemTypes.it_GRID : Specific = New Grid
                Case BoFormItemTypes.it_CHECK_BOX : Specific = New CheckBox
                ' Any other type, such as a static text or a combo box, becomes an edit field
                ' here; the client creates the item of the type asked for.
                Case Else : Specific = New EditText
            End Select
        End Sub

        ''' <summary>An item of the form's XML: position, panes, caption, value, binding, data table.</summary>
        Friend Sub New(ByVal f As Form, ByVal x As XmlElement)
            Me.New(x.GetAttribute("uid"), CInt(x.GetAttribute("type")))
            Left = Val(x.GetAttribute("left"))
            Top = Val(x.GetAttribute("top"))
            Width = Val(x.GetAttribute("width"))
            Height = Val(x.GetAttribute("height"))
            FromPane = Val(x.GetAttribute("from_pane"))
            ToPane = Val(x.GetAttribute("to_pane"))
            Enabled = x.GetAttribute("enabled") <> "0"
            AffectsFormMode = x.GetAttribute("AffectsFormMode") <> "0"
            Dim spec As XmlElement = x.SelectSingleNode("specific")
            If spec Is Nothing Then Exit Sub
            If spec.HasAttribute("caption") Then Specific.Caption = spec.GetAttribute("caption")
            If spec.HasAttribute("value") Then Specific.Value = spec.GetAttribute("value")
            Dim bind As XmlElement = spec.SelectSingleNode("databind")
            If bind IsNot Nothing Then CType(Specific, EditText).Source = f.DataSources.UserDataSources(bind.GetAttribute("alias"))
            If spec.HasAttribute("DataTable") Then Specific.DataTable = f.DataSources.DataTables(spec.GetAttribute("DataTable"))
        End Sub
    End Class

    Public Class Button
        Public Caption As String = ""
    End Class

    ''' <summary>An edit field; bound to a user data source, it shares its value.</summary>
    Public Class EditText
        Friend Source As New UserDataSource

        Public Property Value As String
            Get
                Return Source.ValueEx
            End Get
            Set(ByVal value As String)
                Source.ValueEx = value
            End Set
        End Property

        ''' <summary>
        ''' Same as Value here; in the client, String is the text as displayed, formatted by the
        ''' field's type, and can differ from Value for dates and numbers.
        ''' </summary>
        Public ReadOnly Property [String] As String
            Get
                Return Value
            End Get
        End Property
    End Class

    ''' <summary>A check box holds its value ("Y" or "N") as an edit field does.</summary>
    Public Class CheckBox
        Inherits EditText
        Public Caption As String = ""
    End Class

    Public Class Grid
        Public DataTable As DataTable

        Public Function GetDataTableRowIndex(ByVal row As Integer) As Integer
            ' Returns the row unchanged, since this grid is never sorted or grouped; the client
            ' maps a displayed row to its data-table row, which can differ once the grid is sorted
            ' or collapsed.
            Return row
        End Function
    End Class

    ''' <summary>Columns and rows of a query, read through the company's Recordset.</summary>
    Public Class DataTable
        Private ReadOnly Comp As SAPbobsCOM.Company
        Private Data As New SAPbobsCOM.Rows

        Friend Sub New(ByVal pComp As SAPbobsCOM.Company)
            Comp = pComp
        End Sub

        Public ReadOnly Property Rows As List(Of Object())
            Get
                Return Data.Values
            End Get
        End Property

        Friend ReadOnly Property Columns As List(Of String)
            Get
                Return Data.Columns
            End Get
        End Property

        Public Sub ExecuteQuery(ByVal sql As String)
            Dim rs As New SAPbobsCOM.Recordset(Comp)
            rs.DoQuery(sql)
            Data = rs.Data
        End Sub

        Public Function GetValue(ByVal column As Object, ByVal row As Integer) As Object
            Return New SAPbobsCOM.Fields(Data, row).Item(column).Value
        End Function

        Public Sub SetValue(ByVal column As Object, ByVal row As Integer, ByVal value As Object)
            Dim cell As SAPbobsCOM.Field = New SAPbobsCOM.Fields(Data, row).Item(column)
            cell.Value = value
        End Sub
    End Class

End Namespace
