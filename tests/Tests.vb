Imports System.IO
Imports System.Reflection

''' <summary>
''' Runs every test of Cases and prints a line for each, then the totals.
''' </summary>
Module Runner

    Function Main() As Integer
        Dim passed, failed As Integer
        For Each test In GetType(Cases).GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
            Try
                test.Invoke(Nothing, Nothing)
                passed += 1
                Console.WriteLine("PASS " & test.Name)
            Catch ex As TargetInvocationException
                failed += 1
                Console.WriteLine("FAIL " & test.Name & ": " & ex.InnerException.Message)
            End Try
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

End Module

''' <summary>
''' What a test needs: a new company database, report files, and sessions of the built add-on on
''' the client stand-in, started as the README starts it.
''' </summary>
Module Session

    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "bba-tests", Guid.NewGuid().ToString("N"))).FullName

    Function NewFile() As String
        Return Path.Combine(Folder, Guid.NewGuid().ToString("N") & ".db")
    End Function

    ''' <summary>Writes a report file in the report stand-in's format: one query.</summary>
    Function Report(ByVal query As String) As String
        Dim file As String = Path.Combine(Folder, Guid.NewGuid().ToString("N") & ".rpt")
        IO.File.WriteAllText(file, query)
        Return file
    End Function

    ''' <summary>Starts the add-on on the database, types the lines, and returns what the client printed.</summary>
    Function Run(ByVal db As String, ByVal ParamArray lines() As String) As String
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "prjImpressionAnalyses.exe") & """ """ & db & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.StandardOutputEncoding = Text.Encoding.UTF8
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(info)
            Dim input As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(vbLf, lines) & vbLf)
            p.StandardInput.BaseStream.Write(input, 0, input.Length)
            p.StandardInput.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(60000) Then Throw New Exception("the add-on did not end")
            Return output
        End Using
    End Function

    Sub Expect(ByVal output As String, ByVal ParamArray texts() As String)
        For Each wanted In texts
            If Not output.Contains(wanted) Then Throw New Exception("""" & wanted & """ not printed in:" & vbLf & output)
        Next
    End Sub

    Sub Refuse(ByVal output As String, ByVal ParamArray texts() As String)
        For Each wanted In texts
            If output.Contains(wanted) Then Throw New Exception("""" & wanted & """ printed in:" & vbLf & output)
        Next
    End Sub

    ''' <summary>
    ''' A new company with customers C1 and C2, supplier S1, items A1 (property 3) and A2 (property
    ''' 5), and the print types given as value lists of [@MG2S_BBA_IMPRTYPE] (Code, Name, U_Caract,
    ''' U_Type, U_StdReport, U_RDRReport, U_DLNReport, U_UsePartReport).
    ''' </summary>
    Function NewCompany(ByVal ParamArray types() As String) As String
        Dim db As String = NewFile()
        Run(db, {"sql insert into OCRD values ('C1', 'Client Un', 'C'), ('C2', 'Client Deux', 'C'), ('S1', 'Fournisseur', 'S')",
                 "sql insert into OITM (ItemCode, ItemName, QryGroup3) values ('A1', 'Vin rouge', 'Y')",
                 "sql insert into OITM (ItemCode, ItemName, QryGroup5) values ('A2', 'Vin blanc', 'Y')"}.Concat(
            types.Select(Function(t) "sql insert into [@MG2S_BBA_IMPRTYPE] values " & t)).ToArray())
        Return db
    End Function

End Module
