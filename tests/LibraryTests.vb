''' <summary>
''' The aligners, readers, parsers and sorts of Bioinfo and VBFunction, called directly.
''' </summary>
Public Class LibraryTests
    <Fact>
    Sub LocalAlignmentsShowEachLetterOnce()
        ' The read and reference share ACGTAC, so the ungapped aligners report 6 matched bases
        ' over an alignment 6 long. Every aligner is expected to show both whole inputs, padded
        ' only with trailing spaces that TrimEnd drops.
        Dim gapless As AlignmentResultStru = FastPairwiseAlignment_FASTQ_FASTA("TTACGTAC", "IIIIIIII", "GGACGTACGG")
        Dim bothFastq As AlignmentResultStru = FastPairwiseAlignment_FASTQ("TTACGTAC", "IIIIIIII", "GGACGTACGG", "IIIIIIIIII")
        Dim gapped As AlignmentResultStru = PairwiseAlignment_SW_FASTQ("TTACGTAC", "IIIIIIII", "GGACGTACGG", "IIIIIIIIII")

        For Each r In {gapless, bothFastq, gapped}
            Assert.Equal({"TTACGTAC", "GGACGTACGG"}, {r.seq1.TrimEnd, r.seq2.TrimEnd})
        Next
        Assert.Equal({6, 6, 6, 6}, {gapless.match, gapless.alignLength, bothFastq.match, bothFastq.alignLength})
    End Sub

    <Fact>
    Sub BandedAlignmentsKeepTheUnshiftedGapWhenItScoresBetter()
        ' The second sequence has an extra T after AC, so the best alignment opens one gap there
        ' and has no mismatch.
        For Each r In {PairwiseAlignment_SW2r("ACGTTAGCCA", "ACTGTTAGCCA", False),
                       PairwiseAlignment_SW2rsg("ACGTTAGCCA", "ACTGTTAGCCA", False)}
            Assert.Equal({0, 1}, {r.mismatch, r.gap})
            Assert.Equal("AC-GTTAGCCA", r.seq1)
        Next
    End Sub

    <Fact>
    Sub ReadersKeepEveryRecordAndBase()
        NewFolder()
        File.WriteAllText("r.fq", "@r1" & vbLf & "ACGT" & vbLf & "+" & vbLf & "@@II" & vbLf & "@r2" & vbLf & "GGCC" & vbLf & "+" & vbLf & "I@@I" & vbLf)
        Dim fq() As FASTAstru = FASTQread("r.fq", 1, 0)
        ' Element 0 of the result is left empty, and records start at index 1.
        Assert.Equal({Nothing, "r1", "r2"}, fq.Select(Function(r) r.FASTAname))

        File.WriteAllText("one.fa", ">chr1" & vbLf & "ACGT" & vbLf & "GG" & vbLf)
        ' The sequence lines of one record are joined without breaks.
        Assert.Equal("ACGTGG", FASTAread_SingleSlow("one.fa").FASTAseq)

        ' Cropping 3 bases leaves qualities "IIIIII#II", cut before the '#'.
        File.WriteAllText("crop.fq", "@c" & vbLf & "TTTACGTACGGA" & vbLf & "+" & vbLf & "###IIIIII#II" & vbLf)
        Using sr As New StreamReader("crop.fq")
            Dim r As FASTAstru = PrefilterOneRead(sr, 3, 4, 100, False, 4, New Byte() {}, 33, 20, True)
            Assert.Equal({"ACGTAC", "IIIIII"}, {r.FASTAseq, r.FASTQquality})
        End Using
    End Sub

    <Fact>
    Sub ParsersReadQuotesAndBases()
        ' An opening quote with no closing one still yields the rest of the text.
        Assert.Equal("abc def", GetQuoteContent("/product=""abc def"))
        Assert.Equal("abc", GetQuoteContent("/gene=""abc"""))
        Assert.Equal(3, nt2ID("G"))
    End Sub

    <Fact>
    Sub SortsTakeUnsignedValuesAndLongRunsOfEqualOnes()
        Dim rnd As New Random(3)
        Dim keys(2999) As Integer, values(2999) As UInteger
        For i = 0 To keys.Length - 1
            keys(i) = rnd.Next(1000)
            ' Each value is its key plus 3000000000, above the Integer range, so the check below
            ' finds any pair the sort splits.
            values(i) = CUInt(keys(i)) + 3000000000UI
        Next
        ParallelQuickSort(keys, values)
        For i = 0 To keys.Length - 1
            Assert.Equal(CUInt(keys(i)) + 3000000000UI, values(i))
            If i > 0 Then Assert.True(keys(i - 1) <= keys(i))
        Next

        ' 13 and 40 share no factor, so (i*13) Mod 40 takes each value from 0 to 39 once. The 40
        ' keys are therefore distinct, running from 3999999727 to 4000000000 in scrambled order.
        Dim big() As UInteger = Enumerable.Range(0, 40).Select(Function(i) CUInt(4000000000UI - 7 * ((i * 13) Mod 40))).ToArray
        ' Each partner differs from its key in the lowest bit, so the pairing can be checked after
        ' sorting.
        Dim paired() As UInteger = big.Select(Function(v) v Xor 1UI).ToArray
        MergeSortIterative(big, paired)
        Assert.Equal(big.OrderBy(Function(v) v), big)
        Assert.Equal(big.Select(Function(v) v Xor 1UI), paired)

        ' On a thread with a 256 kB stack, as many equal values overflow it unless each partition
        ' splits them.
        Dim same() As Integer = Enumerable.Repeat(5, 20000).Concat(Enumerable.Range(0, 100).Select(Function(i) rnd.Next(10))).ToArray
        Dim sorter As New Threading.Thread(Sub() Quicksort(same, 0, same.Length - 1), 256 * 1024)
        sorter.Start()
        sorter.Join()
        Assert.Equal(same.OrderBy(Function(v) v), same)
    End Sub
End Class
