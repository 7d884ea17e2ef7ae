Imports System.IO
Imports CalroTec
Imports Xunit

''' <summary>014's GetWaveReferences through CreateObject("AlnoDor.CAlnoDor"), on ug_inspect's output for a part.</summary>
Public Class AlnoDorTests

    ''' <summary>
    ''' Calls GetWaveReferences on an object created from the class name AlnoDor.CAlnoDor, passing a
    ''' model file and a row table that it fills in place. The tests check the rows added for the
    ''' model's WaveLink lines. Each row gives the linked file's full path and file name, its
    ''' upper-case name without extension, the reference kind WAVE and a loaded flag of 0. Relative
    ''' links resolve against the model's folder. The helper returns the table it was given, so a
    ''' test can fill it beforehand with rows that must be skipped.
    ''' </summary>
    Private Shared Function WaveReferences(model As String, table As CFieldCollectionTable) As CFieldCollectionTable
        Dim alnoDor As Object = SolmeTro.ComRegistry.CreateObject("AlnoDor.CAlnoDor")
        alnoDor.GetWaveReferences(model, table)
        Return table
    End Function

    <Fact>
    Public Sub WaveLinkBecomesARow()
        Dim asm As String = NewAssembly("wave")
        Dim dir As String = Path.GetDirectoryName(asm)
        ' The assembly folder from NewAssembly is expected to hold part2.prt with a single wave
        ' link, to part1.prt.
        Dim table As CFieldCollectionTable = WaveReferences(Path.Combine(dir, "part2.prt"), New CFieldCollectionTable)
        Assert.Equal(1, table.Count)
        Assert.Equal(Path.Combine(dir, "part1.prt"), table(1).getItemByName2("ModelFullName"))
        Assert.Equal("part1.prt", table(1).getItemByName2("ModelName"))
        Assert.Equal("PART1", table(1).getItemByName2("ComponentName"))
        Assert.Equal("WAVE", table(1).getItemByName2("ModelReference"))
        Assert.Equal("0", table(1).getItemByName2("ModelIsLoaded"))
    End Sub

    <Fact>
    Public Sub WaveLinkToAPartInAnotherFolder()
        Dim dir As String = Path.GetDirectoryName(NewAssembly("waveOther"))
        Dim other As String = Path.Combine(Path.GetDirectoryName(dir), "waveOtherLib")
        Directory.CreateDirectory(other)
        File.WriteAllLines(Path.Combine(other, "bracket.prt"), {"Type: Part"})
        Dim model As String = Path.Combine(dir, "part3.prt")
        ' A link starting with ../ is resolved from the model's own folder into the sibling
        ' library folder.
        File.WriteAllLines(model, {"Type: Part", "WaveLink: ../waveOtherLib/bracket.prt"})
        Dim table As CFieldCollectionTable = WaveReferences(model, New CFieldCollectionTable)
        Assert.Equal(Path.Combine(other, "bracket.prt"), table(1).getItemByName2("ModelFullName"))
    End Sub

    ''' <summary>Names already in the table and names containing the model's own name are skipped.</summary>
    <Fact>
    Public Sub KnownAndOwnNamesAreSkipped()
        Dim asm As String = NewAssembly("waveRules")
        Dim dir As String = Path.GetDirectoryName(asm)
        File.WriteAllLines(Path.Combine(dir, "part4.prt"), {"Type: Part"})
        Dim model As String = Path.Combine(dir, "part3.prt")
        ' part1.prt is already in the table and part3_skeleton.prt contains the model's name
        ' part3, so only part4.prt is added, as row 2 after the prefilled row.
        File.WriteAllLines(model, {"Type: Part", "WaveLink: part1.prt", "WaveLink: part3_skeleton.prt", "WaveLink: part4.prt"})
        Dim table As New CFieldCollectionTable
        Dim known As CFieldCollection = New CFieldCollection
        known.AddField("ModelFullName", Path.Combine(dir, "part1.prt"))
        table.Add(known)
        WaveReferences(model, table)
        Assert.Equal(2, table.Count)
        Assert.Equal(Path.Combine(dir, "part4.prt"), table(2).getItemByName2("ModelFullName"))
    End Sub

    <Fact>
    Public Sub PartWithoutWaveDataAddsNothing()
        Dim asm As String = NewAssembly("noWave")
        ' part1.prt has no wave link, so a fresh table keeps 0 rows.
        Assert.Equal(0, WaveReferences(Path.Combine(Path.GetDirectoryName(asm), "part1.prt"), New CFieldCollectionTable).Count)
    End Sub
End Class
