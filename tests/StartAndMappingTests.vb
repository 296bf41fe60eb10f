<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartAndMappingTests
    Shared ReadOnly RefHeaders() As String = {"chrA first test record", "chrB second test record"}

    ''' <summary>
    ''' Writes ref.fa and reads.fq (the standard cuts, then the random reads) in a new working folder.
    ''' </summary>
    Shared Function WriteStandard(ByRef cuts As List(Of Cut), ByRef randoms As List(Of Cut)) As String
        Dim refs() As String = MakeRefs(1, 2, 30000)
        Dim d As String = NewFolder()
        WriteFastaRef("ref.fa", RefHeaders, refs)
        cuts = StandardReads(refs, randoms)
        WriteReads("reads.fq", "FASTQ", cuts.Concat(randoms))
        Return d
    End Function

    <Fact>
    Sub MapsFastqReadsOntoFastaReference()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)

        RunMapper("-Rref.fa", "-Dreads.fq")

        AssertHits(ReadHits("reads-ref.fanse3"), cuts, RefHeaders)
        Assert.Equal(randoms.Select(Function(r) r.Name), UnmappedNames("reads-ref.unmapped"))
        Dim log As String = File.ReadAllText("reads-ref.log")
        Assert.Contains("Reference sequence (-R): ref.fa", log)
        Assert.Contains("Errors allowed (-E): 3", log)
        Assert.Contains("Seed length (-S): 14", log)
    End Sub

    <Fact>
    Sub StartShowsBannerThenExpiryEndsRun()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        Dim d As String = WriteStandard(cuts, randoms)
        Dim psi As New ProcessStartInfo("mono", """" & GetType(Bioinfo).Assembly.Location & """ -Rref.fa -Dreads.fq") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = d}
        Dim p As Process = Process.Start(psi)
        Dim output As String = p.StandardOutput.ReadToEnd
        Assert.True(p.WaitForExit(60000))

        Assert.Contains("Fast and Accurate mapping algorithm for Nucleotide SEquencing", output)
        Assert.DoesNotContain("Parameters", output)
        Assert.Empty(Directory.GetFiles(d, "*.fanse3"))
    End Sub

    <Fact>
    Sub MissingDatasetIsReportedAndNothingWritten()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        Dim d As String = WriteStandard(cuts, randoms)

        Dim output As String = RunMapper("-Rref.fa", "-Dnone.fq", "-S10")

        Assert.Contains("File doesn't exist!", output)
        Assert.Equal({"reads.fq", "ref.fa"}, Directory.GetFiles(d).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub
End Class
