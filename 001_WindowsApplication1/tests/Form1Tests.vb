<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests run one at a time because of the assembly attribute above, which matters since the
''' Translate helper closes every open form other than the one under test.
''' </summary>
Public Class Form1Tests

    ' Clicks Translate!!! and closes the modal "Translated!!!" message box with a timer; returns
    ' how many message boxes were closed.
    Private Shared Function Translate(form As Form1, fileName As String) As Integer
        ' Both the dialog's FileName and TextBox1 are set, because the last test expects no output
        ' when only FileName is set.
        form.aprirgu.FileName = fileName
        form.TextBox1.Text = Path.GetFileName(fileName)
        Dim closed As Integer = 0
        ' The WinForms timer ticks through the message loop that the modal box runs, so it can
        ' close that box and let PerformClick return; disposing it at End Using stops further
        ' ticks.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        ' ToList takes a snapshot, since closing a form changes
                                        ' OpenForms while it is being enumerated.
                                        For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            ' In this single-line If, both the Close and the count
                                            ' run only for forms other than the test form.
                                            If open IsNot form Then open.Close() : closed += 1
                                        Next
                                    End Sub
            closer.Start()
            form.Button2.PerformClick()
        End Using
        Return closed
    End Function

    ''' <summary>
    ''' A random subfolder keeps the requested file name and keeps each test's .provxml output
    ''' apart; the text is written as UTF-16 with a byte order mark.
    ''' </summary>
    Private Shared Function TempFile(name As String, text As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim fileName As String = Path.Combine(folder, name)
        File.WriteAllText(fileName, text, System.Text.Encoding.Unicode)
        Return fileName
    End Function

    <Fact>
    Public Sub StartShowsTheInstructionFromTheResource()
        Using form As New Form1()
            form.Show()
            Assert.Contains("Translate!!!", form.TextBox2.Text)
            Assert.True(form.TextBox2.ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub TranslateWritesTheProvxmlBesideTheFile()
        Dim rgu As String = TempFile("a.rgu", "REGEDIT4" & vbCrLf & "[HKEY_LOCAL_MACHINE\Software\A]" & vbCrLf & """Name""=""Value""" & vbCrLf)
        Dim noKey As String = TempFile("nokey.rgu", "REGEDIT4" & vbCrLf)
        Using form As New Form1()
            form.Show()
            ' Exactly one message box is expected for a file that has a key; the count for the
            ' keyless file is not checked.
            Assert.Equal(1, Translate(form, rgu))
            Translate(form, noKey)
        End Using
        ' Skip(2) passes the root element and the comment line, leaving an empty Registry
        ' characteristic.
        Assert.Equal({"   <characteristic type=""Registry"">", "   </characteristic>"}, File.ReadAllLines(noKey & ".provxml").Skip(2).Take(2))
        Assert.Equal({"<wap-provisioningdoc>",
                      "<!-- *** COMMENTO *** -->",
                      "   <characteristic type=""Registry"">",
                      "      <characteristic type=""HKLM\Software\A"" translation=""filesystem"">",
                      "         <parm name=""Name"" datatype=""string"" value=""Value""/>",
                      "      </characteristic>",
                      "   </characteristic>",
                      "</wap-provisioningdoc>"}, File.ReadAllLines(rgu & ".provxml"))
    End Sub

    <Fact>
    Public Sub TranslateRulesForRootsAndValueTypes()
        ' Covers leading spaces, escaped backslashes, dword:0000001a read as hex giving 26, hex
        ' data continued with a trailing backslash and joined to 01,02,03,04, and &, < and > that
        ' must be escaped in XML.
        Dim reg As String = TempFile("b.reg", String.Join(vbCrLf, {
            "REGEDIT4", "",
            "[HKEY_CURRENT_USER\One]",
            "  ""Path""=""C:\\Windows\\x.dll""",
            """Count""=dword:0000001a",
            """Data""=hex:01,02,\",
            "    03,\",
            "    04",
            "[HKEY_CLASSES_ROOT\Two&Three]",
            """List""=multi_sz:a&#xF000;b",
            """<A>""=""x&y"""}))
        Using form As New Form1()
            form.Show()
            Translate(form, reg)
        End Using
        ' Skip(3) passes the root, the comment and the Registry opener, so only the key sections
        ' and the closing tags are compared.
        Assert.Equal({"      <characteristic type=""HKCU\One"" translation=""filesystem"">",
                      "         <parm name=""Path"" datatype=""string"" value=""C:\Windows\x.dll""/>",
                      "         <parm name=""Count"" datatype=""integer"" value=""26""/>",
                      "         <parm name=""Data"" datatype=""binary"" value=""01,02,03,04""/>",
                      "      </characteristic>",
                      "      <characteristic type=""HKCR\Two&amp;Three"" translation=""filesystem"">",
                      "         <parm name=""List"" datatype=""multiplestring"" value=""a,b""/>",
                      "         <parm name=""&lt;A&gt;"" datatype=""string"" value=""x&amp;y""/>",
                      "      </characteristic>",
                      "   </characteristic>",
                      "</wap-provisioningdoc>"}, File.ReadAllLines(reg & ".provxml").Skip(3))
    End Sub

    <Fact>
    Public Sub TranslateWithNoFileChosenWritesNothing()
        Dim rgu As String = TempFile("c.rgu", "REGEDIT4" & vbCrLf)
        Using form As New Form1()
            form.Show()
            ' Only FileName is set and TextBox1 keeps its start value, so no output file is
            ' expected.
            form.aprirgu.FileName = rgu
            form.Button2.PerformClick()
        End Using
        Assert.False(File.Exists(rgu & ".provxml"))
    End Sub

End Class
