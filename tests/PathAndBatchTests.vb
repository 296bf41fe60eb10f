''' <summary>
''' Checks where the mapper finds its inputs and where it writes outputs. A folder given to -R is
''' read as one reference per file, each named by its file name, and outputs take the folder's name,
''' as in reads-refdir. When the reads are given with a folder, outputs are written beside them in
''' that folder. With --batchmode, -D names a list of datasets read from the list's folder or from a
''' path= first line; a missing entry is reported while the others are mapped, each to its own
''' output in the dataset's folder or in the folder given by -O.
''' </summary>
Public Class PathAndBatchTests
    <Fact>
    Sub ReferenceFolderNamesReferencesByFileName()
        Dim refs() As String = StandardRefs()
        NewFolder()
        Directory.CreateDirectory("refdir")
        File.WriteAllText(Path.Combine("refdir", "chrA"), refs(0))
        File.WriteAllText(Path.Combine("refdir", "chrB"), refs(1))
        Dim randoms As List(Of Cut) = Nothing
        Dim cuts As List(Of Cut) = StandardReads(refs, randoms)
        WriteReads("reads.fq", "FASTQ", cuts.Concat(randoms))

        RunMapper("-Rrefdir", "-Dreads.fq", "-S10")

        AssertHits(ReadHits("reads-refdir.fanse3"), cuts, {"chrA", "chrB"})
    End Sub

    <Fact>
    Sub OutputGoesBesideReadsGivenWithFolders()
        Dim refs() As String = StandardRefs()
        Dim d As String = NewFolder()
        Directory.CreateDirectory("refs")
        Directory.CreateDirectory("data")
        WriteFastaRef(Path.Combine("refs", "ref.fa"), {"r1", "r2"}, refs)
        Dim randoms As List(Of Cut) = Nothing
        Dim cuts As List(Of Cut) = StandardReads(refs, randoms)
        WriteReads(Path.Combine("data", "reads.fq"), "FASTQ", cuts.Concat(randoms))

        RunMapper("-R" & Path.Combine(d, "refs", "ref.fa"), "-D" & Path.Combine("data", "reads.fq"), "-S10")

        AssertHits(ReadHits(Path.Combine("data", "reads-ref.fanse3")), cuts, {"r1", "r2"})
        Assert.True(File.Exists(Path.Combine("data", "reads-ref.unmapped")))
    End Sub

    <Fact>
    Sub BatchModeMapsEachListedDatasetAndReportsMissingOnes()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        Dim d As String = WriteStandard(cuts, randoms, False)
        Directory.CreateDirectory("sets")
        WriteReads(Path.Combine("sets", "a.fq"), "FASTQ", cuts.Take(6))
        WriteReads(Path.Combine("sets", "b.fa"), "FASTA", cuts.Skip(6))
        File.WriteAllLines(Path.Combine("sets", "list.txt"), {"a.fq", "none.fq", "b.fa"})

        Dim output As String = RunMapper("-Rref.fa", "-D" & Path.Combine("sets", "list.txt"), "--batchmode", "-S10")

        Assert.Contains("File doesn't exist!", output)
        AssertHits(ReadHits(Path.Combine("sets", "a-ref.fanse3")), cuts.Take(6), RefHeaders)
        AssertHits(ReadHits(Path.Combine("sets", "b-ref.fanse3")), cuts.Skip(6), RefHeaders)

        ' A path= first line is put before every entry, and -O names the output folder.
        Directory.CreateDirectory("out")
        File.WriteAllLines("list2.txt", {"path=" & Path.Combine(d, "sets"), "b.fa", "none.fq", "a.fq"})
        output = RunMapper("-Rref.fa", "-Dlist2.txt", "--batchmode", "-Oout", "-S10")

        Assert.Contains("File doesn't exist!", output)
        AssertHits(ReadHits(Path.Combine("out", "a-ref.fanse3")), cuts.Take(6), RefHeaders)
        AssertHits(ReadHits(Path.Combine("out", "b-ref.fanse3")), cuts.Skip(6), RefHeaders)
    End Sub
End Class
