' Stand-in for the maker's report interface (MG2S_CrystalInterface) and the report engine behind
' it (MG2S_CrystalTools). A report file is a text file holding one SQLite query whose parameters
' are written {?Name}; a preview prints the file, the parameters and the rows.
Imports System.Text.RegularExpressions
Imports MG2S_CrystalInterface

Namespace MG2S_CrystalInterface

    ''' <summary>A class, not an interface, so that its nested ICrystalReport can be imported.</summary>
    Public MustInherit Class ICrystalDefinition
        Public MustOverride Function loadreport(ByVal file As String) As ICrystalReport

        Interface ICrystalReport
            ReadOnly Property Params As List(Of String)
            Property ParamValue(ByVal name As String) As Object
            Sub setLogon(ByVal server As String, ByVal database As String, ByVal user As String, ByVal password As String)
            Sub setTrustedLogon(ByVal server As String, ByVal database As String, Optional ByVal integrated As Boolean = True)
            Function getRowsCount() As Integer
            Sub Preview()
            Sub Dispose()
        End Interface
    End Class

End Namespace

Namespace MG2S_CrystalTools

    Public Class Tools
        Inherits ICrystalDefinition

        ' Reports loaded, so the client can let their previews print before it closes.
        Private Shared ReadOnly Loaded As New List(Of Report)

        Public Shared Function getCrystalTools(ByVal appName As String) As ICrystalDefinition
            Return New Tools
        End Function

        Public Overrides Function loadreport(ByVal file As String) As ICrystalDefinition.ICrystalReport
            Dim rpt As New Report(file, IO.File.ReadAllText(file))
            SyncLock Loaded
                Loaded.Add(rpt)
            End SyncLock
            Return rpt
        End Function

        ''' <summary>Waits for the reports being printed: done, failed, or their thread ended.</summary>
        Friend Shared Sub WaitForPreviews()
            Threading.Thread.Sleep(1000)
            Dim limit As Date = Now.AddSeconds(30)
            Do While Now < limit
                SyncLock Loaded
                    If Loaded.TrueForAll(Function(r) r.Done OrElse Not r.Worker.IsAlive) Then Exit Do
                End SyncLock
                Threading.Thread.Sleep(50)
            Loop
        End Sub
    End Class

    Friend Class Report
        Implements ICrystalDefinition.ICrystalReport

        ' A parameter is written {?Name} in the query.
        Private Shared ReadOnly Parameter As New Regex("\{\?(\w+)\}")
        Private ReadOnly File As String
        Private ReadOnly Query As String
        Private ReadOnly Values As New Dictionary(Of String, Object)
        Private Database As String
        Friend ReadOnly Worker As Threading.Thread = Threading.Thread.CurrentThread
        Friend Done As Boolean

        Friend Sub New(ByVal pFile As String, ByVal pQuery As String)
            File = pFile
            Query = pQuery
            For Each m As Match In Parameter.Matches(Query)
                Values(m.Groups(1).Value) = Nothing
            Next
        End Sub

        Public ReadOnly Property Params As List(Of String) Implements ICrystalDefinition.ICrystalReport.Params
            Get
                Return Values.Keys.ToList()
            End Get
        End Property

        Public Property ParamValue(ByVal name As String) As Object Implements ICrystalDefinition.ICrystalReport.ParamValue
            Get
                Return Values(name)
            End Get
            Set(ByVal value As Object)
                Values(name) = value
            End Set
        End Property

        Public Sub setLogon(ByVal server As String, ByVal pDatabase As String, ByVal user As String, ByVal password As String) Implements ICrystalDefinition.ICrystalReport.setLogon
            Database = pDatabase
        End Sub

        Public Sub setTrustedLogon(ByVal server As String, ByVal pDatabase As String, Optional ByVal integrated As Boolean = True) Implements ICrystalDefinition.ICrystalReport.setTrustedLogon
            Database = pDatabase
        End Sub

        Private Function Rows() As SAPbobsCOM.Rows
            Try
                Return SAPbobsCOM.Company.Execute(Database, Parameter.Replace(Query, "@$1"), Values)
            Catch
                Done = True
                Throw
            End Try
        End Function

        Public Function getRowsCount() As Integer Implements ICrystalDefinition.ICrystalReport.getRowsCount
            Return Rows().Values.Count
        End Function

        ''' <summary>Prints the report in one write.</summary>
        Public Sub Preview() Implements ICrystalDefinition.ICrystalReport.Preview
            Dim text As New Text.StringBuilder("[preview] " & File & vbLf)
            For Each p In Values
                text.Append("  " & p.Key & " = " & Convert.ToString(p.Value) & vbLf)
            Next
            For Each row In Rows().Values
                text.Append("  | " & String.Join(" | ", row) & vbLf)
            Next
            Console.Write(text.ToString())
        End Sub

        Public Sub Dispose() Implements ICrystalDefinition.ICrystalReport.Dispose
            Done = True
        End Sub
    End Class

End Namespace
