Imports System.IO
Imports System.Text
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Xunit

''' <summary>
''' The intel pipeline under Mono. ChatLogsManager, IntelManager, RadarRenderer, AudioManager,
''' GameLogManager, Listener and UserSettings hold WPF types in their fields and don't load here;
''' the log files are opened and tailed through LogFileInfo, which does.
''' </summary>
Public Class IntelPipelineTests

    ''' <summary>
    ''' Writes a log in the game's format: header, then body lines ending in CRLF.
    ''' </summary>
    Private Shared Sub Append(path As String, text As String, enc As Encoding)
        Using fs As New FileStream(path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
            Dim bytes = enc.GetBytes(text)
            fs.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    <Fact>
    Public Sub AnOpenedLogReadsTheLinesAppendedLaterInTheLogsOwnEncoding()
        ' Chat logs are UTF-16 with a byte order mark, game logs UTF-8. The tail
        ' (ChatLogsManager.ParseChangedLogFile) reads each log from the length it had when it was
        ' opened, where no byte order mark is left to tell the encoding.
        Dim dir = Path.Combine(Path.GetTempPath(), "NearIntel_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim logs = {
                ("Delve Intel_20261215_101010_90000001.txt", LogFileTypes.Intel, "Delve Intel", CType(New UnicodeEncoding(False, True), Encoding),
                 "---------------------------------------------------------------" & vbCrLf &
                 "  Channel ID:      -31000001" & vbCrLf &
                 "  Channel Name:    Delve Intel" & vbCrLf &
                 "  Listener:        Ava Scout" & vbCrLf &
                 "  Session started: 2026.12.15 10:10:10" & vbCrLf &
                 "---------------------------------------------------------------" & vbCrLf & vbCrLf,
                 "[ 2026.12.15 10:11:12 ] Bo Watcher > 1DQ1-A  Hostile Pilot  Sabre nv"),
                ("20261215_101010_90000001.txt", LogFileTypes.GameLog, "Spielprotokoll", CType(New UTF8Encoding(False), Encoding),
                 "------------------------------------------------------------" & vbCrLf &
                 "  Spielprotokoll" & vbCrLf &
                 "  Empfänger: Ava Scout" & vbCrLf &
                 "  Sitzung gestartet: 2026.12.15 10:10:10" & vbCrLf &
                 "------------------------------------------------------------" & vbCrLf,
                 "[ 2026.12.15 10:12:00 ] (combat) Dread Guristas Eliminator – Größe")}

            For Each log In logs
                Dim file = Path.Combine(dir, log.Item1)
                Append(file, Encoding.Unicode.GetString(log.Item4.GetPreamble()) & log.Item5, log.Item4)

                Dim lfi As New LogFileInfo(file, "Ava Scout", New Date(2026, 12, 15, 10, 10, 10), log.Item3, log.Item2)
                lfi.OpenLogFile()
                Assert.False(lfi.HasLengthChanged)

                Append(file, log.Item6 & vbCrLf, log.Item4)
                Assert.True(lfi.HasLengthChanged, log.Item1)

                With lfi.LogFileStreamReader
                    .BaseStream.Position = lfi.PreviousStreamLength
                    Assert.Equal(log.Item6, .ReadLine())
                End With
                lfi.CloseLogFile()
            Next
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
