Imports System.IO

''' <summary>
''' Every test runs in a scratch folder: the working directory holds the reader's field file and
''' the core server's folder, and the settings live there too, never in the user's own.
''' </summary>
<SetUpFixture>
Public Class Scratch

    Public Shared Folder As String

    <OneTimeSetUp>
    Public Sub CreateFolder()
        Folder = Path.Combine(Path.GetTempPath(), "DrawerEncoderTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Folder, "config"))
        Environment.CurrentDirectory = Folder
    End Sub

    <OneTimeTearDown>
    Public Sub DeleteFolder()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Writes the reader X's field: one tag a line, TID, EPC and reserved bank in hex.
    ''' </summary>
    Public Shared Sub WriteField(ByVal reader As String, ByVal ParamArray tags As String())
        File.WriteAllLines(Path.Combine(Folder, reader & ".field"), tags)
    End Sub

    Public Shared Function ReadField(ByVal reader As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, reader & ".field")).Where(Function(l) l.Trim() <> "").ToArray()
    End Function

    ''' <summary>
    ''' A blank tag (its EPC is not AWC coded) with the TID that ends in the number given.
    ''' </summary>
    Public Shared Function BlankTag(ByVal number As Integer) As String
        Return String.Format("E2801170{0:X8}0000020A,300000000000000000{0:X6},0000000000000000", number)
    End Function

    ''' <summary>
    ''' Pumps the window messages until the condition holds or the seconds run out.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 15) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

End Class
