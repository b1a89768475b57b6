Imports System.Net.NetworkInformation
Imports System.Reflection

''' <summary>
''' Tests Module1's startup, licence check and ValueOfTwoString. RunClosingForms runs each call
''' while a timer records and closes the forms it opens. InEmptyFolder first switches to a fresh
''' temporary directory, so no licence file exists unless a test writes one.
''' </summary>
Public Class Module1Tests

    ' Runs the action while a timer, ticking inside its message loops, records each open form
    ' (a message box's caption and text, the License Manager's state) and closes it.
    Private Shared Function RunClosingForms(ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        ' This Windows Forms timer ticks only while a message loop runs, which here means inside
        ' the modal dialogs the action opens.
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    ' ToList takes a snapshot, because closing a form removes it from OpenForms
                    ' while the loop is still running.
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                        Dim licMngrForm = TryCast(f, LicMngr)
                        If licMngrForm IsNot Nothing Then
                            seen.Add(f.Text & ":" & licMngrForm.CheckBox2.Checked & ":" & licMngrForm.TextBox1.Text)
                        Else
                            ' For other forms, the private msgbox_text field is read by
                            ' reflection. If the type has no such field, the null-conditional
                            ' yields Nothing and only the caption and colon are recorded.
                            seen.Add(f.Text & ":" & f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f))
                        End If
                        f.Close()
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    Private Shared Function InEmptyFolder(ByVal action As Action) As List(Of String)
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim before = Environment.CurrentDirectory
        Environment.CurrentDirectory = folder
        Try
            Return RunClosingForms(action)
        Finally
            Environment.CurrentDirectory = before
            Directory.Delete(folder, True)
        End Try
    End Function

    <Fact>
    Public Sub StartWithoutLicenceShowsCautionThenLicenseManagerWithPCInfos()
        Dim seen = InEmptyFolder(Sub() Module1.main(New String() {}))

        Assert.StartsWith("Caution:膜超音波特性:No License File", seen(0))
        ' Single also requires that exactly one License Manager was seen with CheckBox2 checked.
        Dim manager = seen.Single(Function(s) s.StartsWith("License Manager:True:"))
        Assert.EndsWith("File End", manager)
        ' Formats MACs as the stub does, for example 00:1A:2B:3C:4D:5E, and drops interfaces that
        ' have no address.
        Dim macs = NetworkInterface.GetAllNetworkInterfaces().
            Select(Function(n) String.Join(":", n.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))).
            Where(Function(m) m <> "")
        Assert.Contains(macs, Function(m) manager.Contains(vbCrLf & m & ","))
    End Sub

    <Fact>
    Public Sub UnreadableLicenceIsRefusedAsTerm()
        Dim result As Object = Nothing
        Dim seen = InEmptyFolder(
            Sub()
                File.WriteAllText("license.lic", "not a licence")
                result = GetType(LicMngr).Assembly.GetType("膜超音波特性.Module1").
                    GetMethod("CheckLicense", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
            End Sub)

        Assert.Equal(30, result)
        Assert.Equal({"Caution:License expired" & vbCr & "Term"}, seen)
    End Sub

    ''' <summary>
    ''' A non-numeric operand and division by zero both give 0, and a minus in front of either
    ''' operand is read as its sign.
    ''' </summary>
    <Theory>
    <InlineData("1.5+2", 3.5)>
    <InlineData("7-10", -3.0)>
    <InlineData("3*4", 12.0)>
    <InlineData("9/4", 2.25)>
    <InlineData("42.5", 42.5)>
    <InlineData("a*4", 0.0)>
    <InlineData("5/0", 0.0)>
    <InlineData("-5", -5.0)>
    <InlineData("-7-10", -17.0)>
    <InlineData("-2*-3", 6.0)>
    Public Sub ValueOfTwoStringEvaluatesEachOperator(ByVal s As String, ByVal expected As Double)
        Assert.Equal(expected, ValueOfTwoString(s))
    End Sub
End Class
