Imports System.Diagnostics
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.EldeFen
Imports Settings = TORTERIO.EldeFen.My.MySettings

''' <summary>Loading through the host example, and the room borders.</summary>
Public Class LoadAndBordersTests

    Private Shared Function RunHost(drawing As String, input As String) As String
        ' The host executable runs under mono with the quoted drawing path as its single argument.
        ' The working folder is the drawing's, so "SAVE out.dwg" lands beside it.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(BinFolder, "AcadHost.exe") & """ """ & drawing & """")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.WorkingDirectory = Path.GetDirectoryName(drawing)
        Using p As Process = Process.Start(psi)
            p.StandardInput.Write(input)
            p.StandardInput.Close()
            ' Both streams are read to their end before waiting, and their texts are joined so the
            ' asserts search output and errors together. WaitForExit then allows 120000 ms.
            Dim outText As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            Assert.True(p.WaitForExit(120000), "host did not end")
            Return outText
        End Using
    End Function

    Private Shared Function WorkCurves(dwg As String) As List(Of String)
        ' A line counts only when one of its tab-separated fields equals "layer=" plus the
        ' configured work layer name. A layer name that merely starts with it does not match.
        Return File.ReadAllLines(dwg).Where(Function(l) l.Split(vbTab(0)).Contains("layer=" & Settings.Default.AppConfig_WallLayerName_WORK)).ToList()
    End Function

    <Fact>
    Public Sub HostExample_RefusesTheLicence_ThenCopiesAndRemovesBorders()
        Dim doc = OpenSample()
        Dim folder As String = Path.GetDirectoryName(doc.Name)
        ' The script loads, copies borders, saves, removes them and saves again, so out.dwg and
        ' out2.dwg show both states.
        Dim out As String = RunHost(doc.Name, "EldeFen_LOAD" & vbLf & "EldeFen_prepareBorders" & vbLf & "SAVE out.dwg" & vbLf &
                                    "EldeFen_delBorders" & vbLf & "SAVE out2.dwg" & vbLf & "QUIT" & vbLf)
        Assert.Contains("Fehler bei Registrierung der EldeFen-Lizenz", out)
        Assert.Contains("Fehler bei Registrierung der 'EldeFen'-Lizenz", out)
        Assert.DoesNotContain("EldeFen loaded", out)
        ' The refused licence still leaves the border commands working: five curves are copied,
        ' the same count as in the in-process test.
        Assert.True(5 = WorkCurves(Path.Combine(folder, "out.dwg")).Count, out)
        Assert.Empty(WorkCurves(Path.Combine(folder, "out2.dwg")))
    End Sub

    <Fact>
    Public Sub PrepareBorders_CopiesModelSpaceBlockAndXrefCurves_DelBordersRemovesThem()
        Dim doc = OpenSample()
        Run("", AddressOf AppLoad.Commands.EldeFen_prepareBorders)
        Dim copies = OnLayer(doc, Settings.Default.AppConfig_WallLayerName_WORK)
        Dim ends As New List(Of String)
        For Each c As Curve In copies
            ' Colour index 256 is ByLayer, so every copy takes its colour from the work layer.
            Assert.Equal(256, c.ColorIndex)
            Dim s = c.GeometricExtents.MinPoint, e = c.GeometricExtents.MaxPoint
            ' Each copy is compared by its rounded bounding box as "minX,minY-maxX,maxY". This
            ' lets rotated and scaled copies be checked without knowing their curve type.
            ends.Add($"{Math.Round(s.X, 6)},{Math.Round(s.Y, 6)}-{Math.Round(e.X, 6)},{Math.Round(e.Y, 6)}")
        Next
        ends.Sort()
        ' The room outline and the wall line of model space, both insertions of WANDBLK (the second
        ' scaled 2 and turned 90°), and the xref's wall moved to the xref's insertion at 0,20.
        Assert.Equal({"0,0-10,8", "0,20-0,26", "10,4-16,4", "20,0-24,0", "20,10-20,18"}, ends.ToArray)

        Run("", AddressOf AppLoad.Commands.EldeFen_delBorders)
        Assert.Empty(OnLayer(doc, Settings.Default.AppConfig_WallLayerName_WORK))
        ' Only the copies go. The two source curves on WAND remain.
        Assert.Equal(2, OnLayer(doc, "WAND").Count)
    End Sub

End Class
