' Stand-in for SevenZipSharp (namespace SevenZip): SevenZipCompressor hands the work to Debian's
' 7za and raises its events from 7za's progress output.
Imports System.Text.RegularExpressions

Namespace SevenZip
    ''' <summary>
    ''' Builds one 7za command for all files, raises FileCompressionStarted once with the first
    ''' file's name, raises Compressing whenever the output read so far ends in a percentage, and
    ''' throws on a non-zero exit.
    ''' </summary>
    Public Enum CompressionLevel
        Fast = 3
    End Enum

    Public Enum CompressionMethod
        Lzma
    End Enum

    Public Class PercentDoneEventArgs
        Inherits EventArgs
        Public ReadOnly Property PercentDone As Byte

        Public Sub New(percentDone As Byte)
            Me.PercentDone = percentDone
        End Sub
    End Class

    Public Class ProgressEventArgs
        Inherits PercentDoneEventArgs

        Public Sub New(percentDone As Byte)
            MyBase.New(percentDone)
        End Sub
    End Class

    Public Class FileNameEventArgs
        Inherits PercentDoneEventArgs
        Public ReadOnly Property FileName As String

        Public Sub New(fileName As String, percentDone As Byte)
            MyBase.New(percentDone)
            Me.FileName = fileName
        End Sub
    End Class

    Public Class SevenZipBase
        ' The native library's path: 7za is found on the PATH instead, so it is not needed.
        Public Shared Sub SetLibraryPath(libraryPath As String)
        End Sub
    End Class

    Public Class SevenZipCompressor
        Inherits SevenZipBase

        Public Property CompressionLevel As CompressionLevel
        Public Property CompressionMethod As CompressionMethod
        ''' <summary>
        ''' Never read: the events fire regardless, whereas in SevenZipSharp setting this suppresses
        ''' them.
        ''' </summary>
        Public Property FastCompression As Boolean

        Public Event Compressing As EventHandler(Of ProgressEventArgs)
        Public Event FileCompressionStarted As EventHandler(Of FileNameEventArgs)
        Public Event FileCompressionFinished As EventHandler(Of EventArgs)

        Public Sub CompressFiles(archiveName As String, ParamArray fileFullNames As String())
            ' The callers' paths may use backslashes as Windows does.
            Dim files = fileFullNames.Select(Function(f) """" & f.Replace("\"c, "/"c) & """")
            RaiseEvent FileCompressionStarted(Me, New FileNameEventArgs(fileFullNames(0), 0))
            Dim psi As New ProcessStartInfo("7za", String.Format("a -t7z -m0={0} -mx={1} -bsp1 -bso0 ""{2}"" {3}",
                CompressionMethod.ToString().ToUpperInvariant(), CInt(CompressionLevel), archiveName.Replace("\"c, "/"c), String.Join(" ", files)))
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            Using p = Process.Start(psi)
                Dim output As New Text.StringBuilder
                Dim c = p.StandardOutput.Read()
                While c >= 0
                    output.Append(ChrW(c))
                    Dim m = Regex.Match(output.ToString(), "(\d+)%$")
                    If m.Success Then RaiseEvent Compressing(Me, New ProgressEventArgs(CByte(m.Groups(1).Value)))
                    c = p.StandardOutput.Read()
                End While
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New Exception(String.Format("7za failed ({0}) on {1}", p.ExitCode, archiveName))
            End Using
            RaiseEvent FileCompressionFinished(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
