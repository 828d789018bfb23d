''' <summary>
''' Proves a formula from premises by running an external prover process. Prove fills a resource
''' template with a requirement summary, the premise list and the conjecture, then pipes the result
''' to the process's standard input. It maps marker strings in the output to True or False. The
''' constructor creates the process object once, and each Prove starts it again, so a call is
''' refused while an earlier run is still going. Cancel ends the running process.
''' </summary>
Public Class SpassSolver
    Inherits Solver

    Private WithEvents SpassProcess As Process

    Private Shared spassLock As Object = New Object

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return TextTable.DecodeAt712Len10()
        End Get
    End Property

    Public Sub New()

        SpassProcess = New Process
        ' The executable path comes from the application base directory by a fixed text
        ' replacement. All three streams are redirected to pipes.
        SpassProcess.StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory.Replace(TextTable.DecodeAt28668Len20(), TextTable.DecodeAt28084Len18()) & TextTable.DecodeAt19002Len18()
        SpassProcess.StartInfo.Arguments = TextTable.DecodeAt18458Len78()
        SpassProcess.StartInfo.UseShellExecute = False
        SpassProcess.StartInfo.RedirectStandardInput = True
        SpassProcess.StartInfo.RedirectStandardError = True
        SpassProcess.StartInfo.RedirectStandardOutput = True
        SpassProcess.StartInfo.CreateNoWindow = True
        SpassProcess.EnableRaisingEvents = True

    End Sub

    Public Overrides Function Prove(ByVal formula As String, ParamArray premises() As String) As Boolean

        Dim requirements As New RequirementSet
        Dim summary, premiseList, conjecture, input, output, errors As String

        ' Blank premises are skipped here and when the premise list is built, so both use the same
        ' premises.
        For Each premise As String In premises
            If premise.Trim <> String.Empty Then
                requirements.AddRequirement(premise)
            End If
        Next

        requirements.AddRequirement(formula)
        summary = requirements.FormatSummary()

        premiseList = String.Empty

        For Each premise As String In premises
            If premise.Trim <> String.Empty Then
                premiseList = premiseList & TextTable.DecodeAt16464Len16() & ExpressionUtil.ToCanonical(premise) & TextTable.DecodeAt15872Len8()
            End If
        Next

        conjecture = TextTable.DecodeAt16464Len16() & ExpressionUtil.ToCanonical(formula) & TextTable.DecodeAt15872Len8()

        input = My.Resources.SpassInputTemplate
        input = input.Replace(TextTable.DecodeAt15790Len28(), summary)
        input = input.Replace(TextTable.DecodeAt42750Len16(), premiseList)
        input = input.Replace(TextTable.DecodeAt15180Len24(), conjecture)

        ' HasExited throws InvalidOperationException for a process that was never started, and
        ' that exception is swallowed so the first call proceeds.
        Try
            If Not SpassProcess.HasExited Then
                Throw New ValidationException(TextTable.DecodeAt14352Len46())
            End If
        Catch ex As InvalidOperationException
        End Try

        ' The lock is shared, so starts are serialized across all instances.
        SyncLock spassLock
            SpassProcess.Start()
        End SyncLock

        SpassProcess.StandardInput.Write(input)
        SpassProcess.StandardInput.Close()

        ' Both reads run until the process closes its streams. Standard error is read at the
        ' same time, so a full error pipe cannot block the process while its output is read.
        Dim errorReading As Task(Of String) = SpassProcess.StandardError.ReadToEndAsync()
        output = SpassProcess.StandardOutput.ReadToEnd()
        errors = errorReading.Result

        ' One marker means proved and another means not proved. Empty output with empty errors
        ' counts as cancellation, and anything else raises ValidationException with the error
        ' text.
        If output.Contains(TextTable.DecodeAt13180Len56()) Then
            Return True
        ElseIf output.Contains(TextTable.DecodeAt11114Len66()) Then
            Return False
        Else
            If output = String.Empty And errors = String.Empty Then
                Throw New OperationCanceledException(TextTable.DecodeAt9936Len46())
            End If

            Throw New ValidationException(errors)
        End If

    End Function

    Public Overrides Sub Cancel()

        ' Kill throws when no process is running, and that exception is ignored.
        Try
            SpassProcess.Kill()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub SpassProcess_Exited(ByVal sender As Object, ByVal e As EventArgs) Handles SpassProcess.Exited

    End Sub

End Class
