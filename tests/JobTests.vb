''' <summary>
''' One test a mapping switch, each on the standard data (see TestData.WriteStandard) with a
''' seed length of 10 unless the seed length is what it tests.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Copies each read and names it by its 1-based place in the sequence, so the thirteenth read
    ''' is named 13. The source cuts keep their names because Copy is a memberwise clone. These are
    ''' the names the mapper is expected to report for formats without names and under --rename.
    ''' </summary>
    Shared Function Renamed(ByVal reads As IEnumerable(Of Cut)) As List(Of Cut)
        Return reads.Select(Function(c, i)
                                Dim r As Cut = c.Copy
                                r.Name = (i + 1).ToString
                                Return r
                            End Function).ToList
    End Function

    <Fact>
    Sub ReadFormatsGiveTheSameHits()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms, False)
        ' Mapped cuts come first and the three random reads last, so Take(cuts.Count) and
        ' Skip(cuts.Count) below split the expected reads into hits and unmapped lines.
        Dim all As List(Of Cut) = cuts.Concat(randoms).ToList
        WriteReads("fa.fa", "FASTA", all)
        WriteReads("nuc.txt", "NUC", all)
        WriteReads("namenuc.txt", "NAMENUC", all)
        WriteFqc("fqc.fqc", all)
        Dim numbered As List(Of Cut) = Renamed(all)

        ' Each entry holds a dataset file name and its format keyword, separated by a space.
        For Each f In {"fa.fa FASTA", "nuc.txt NUC", "namenuc.txt NAMENUC", "fqc.fqc FQC"}
            Dim name() As String = f.Split(" "c)
            RunMapper("-Rref.fa", "-D" & name(0), "-S10")
            ' Outputs are named from the dataset's base name and the reference's, so fa.fa mapped
            ' onto ref.fa writes fa-ref.fanse3, fa-ref.log and fa-ref.unmapped.
            Dim out As String = Path.GetFileNameWithoutExtension(name(0)) & "-ref"
            ' NUC and FQC records carry only bases, so those runs are expected to report reads
            ' numbered from 1. FASTA and NAMENUC keep the written names.
            Dim expected As List(Of Cut) = If(name(1) = "NUC" Or name(1) = "FQC", numbered, all)

            Assert.Contains("Format:" & name(1), File.ReadAllText(out & ".log"))
            AssertHits(ReadHits(out & ".fanse3"), expected.Take(cuts.Count), RefHeaders)
            ' Each unmapped line is the read name, a tab and its bases, in input order.
            Assert.Equal(expected.Skip(cuts.Count).Select(Function(r) r.Name & vbTab & r.Seq), File.ReadAllLines(out & ".unmapped"))
        Next
    End Sub

    <Fact>
    Sub UniqueSendsTiesToMultimapFile()
        Dim refs() As String = StandardRefs()
        ' Copies 100 bases of r1 from 5000 over r2 at 20000. Taking r2 again from 20100 keeps it
        ' 30000 bases long.
        refs(1) = refs(1).Substring(0, 20000) & refs(0).Substring(5000, 100) & refs(1).Substring(20100)
        NewFolder()
        WriteFastaRef("ref.fa", {"r1", "r2"}, refs)
        Dim unique As Cut = CutRead("unique", refs, 0, 12000, 50, True, 20)
        ' The repeat read spans 5020 to 5069, inside the copied block, so it matches r1 at 5020
        ' and r2 at 20020 equally, each with its one substitution. The unique read at 12000 lies
        ' outside the block.
        Dim repeat As Cut = CutRead("repeat", refs, 0, 5020, 50, False, 30)
        WriteReads("reads.fq", "FASTQ", {unique, repeat})

        RunMapper("-Rref.fa", "-Dreads.fq", "-S10")

        ' Without --unique, a tie is written once to the main file with its positions joined by
        ' commas, and no multimap file is made.
        Assert.Equal({"unique", "repeat"}, ReadHits("reads-ref.fanse3").Keys)
        Assert.Equal("5020,20020", ReadHits("reads-ref.fanse3")("repeat").Positions)
        Assert.False(File.Exists("reads-ref-multimap.fanse3"))

        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "--unique")

        AssertHits(ReadHits("reads-ref.fanse3"), {unique}, {"r1", "r2"})
        ' With --unique, the main file keeps only the unique read. The tie moves to the -multimap
        ' file, with strands, references and positions listed per place, one mismatch and a count
        ' of 2.
        Dim tie As Hit = ReadHits("reads-ref-multimap.fanse3").Single.Value
        Assert.Equal({"repeat", "F,F", "r1,r2", "5020,20020", "1", "2"},
                     {tie.Name, tie.Strand, tie.RefName, tie.Positions, tie.Mismatches.ToString, tie.Count.ToString})
    End Sub

    <Fact>
    Sub IndelReadsMapOnlyWithIndelSwitch()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms, False)
        Dim refs() As String = StandardRefs()
        ' Skips r1 bases 4025 and 4026, giving a 50-base read with a two-base deletion.
        Dim del As String = refs(0).Substring(4000, 25) & refs(0).Substring(4027, 25)
        ' 24 bases, two inserted Gs, then the next 24: 50 bases with a two-base insertion.
        Dim ins As String = refs(1).Substring(9000, 24) & "GG" & refs(1).Substring(9024, 24)
        ' delR is the reverse complement of del, so it should map to the same place on the reverse
        ' strand.
        WriteReads("reads.fq", "FASTQ", {New Cut With {.Name = "del", .Seq = del}, New Cut With {.Name = "ins", .Seq = ins},
                                         New Cut With {.Name = "delR", .Seq = RevComp(del)}})

        ' With -L50 the reads are as long as the longest read allowed.
        For Each sw In {"--indel", "-I1"}
            RunMapper("-Rref.fa", "-Dreads.fq", "-S10", sw, If(sw = "-I1", "-L50", "-L1000"))
            Dim hits As Dictionary(Of String, Hit) = ReadHits("reads-ref.fanse3")

            ' In the alignment string a dot is a matching base and a dash is a deleted one.
            Assert.Equal({"F", RefHeaders(0), "4000"}, {hits("del").Strand, hits("del").RefName, hits("del").Positions})
            ' The two deleted bases repeat the two before them, so either place is right.
            Assert.Contains(hits("del").Align, {New String("."c, 25) & "--" & New String("."c, 25), New String("."c, 23) & "--" & New String("."c, 27)})
            Assert.Equal({"R", RefHeaders(0), "4000"}, {hits("delR").Strand, hits("delR").RefName, hits("delR").Positions})
            Assert.Equal({"F", RefHeaders(1), "9000"}, {hits("ins").Strand, hits("ins").RefName, hits("ins").Positions})
            ' An inserted base shows as its letter, so the 48 matched bases and the 2 inserted Gs
            ' fill the alignment.
            Assert.Equal(2, hits("ins").Align.Count(Function(c) c = "G"c))
            Assert.Equal(48, hits("ins").Align.Count(Function(c) c = "."c))
        Next

        ' Without an indel switch none of the three reads maps, and all three are listed as
        ' unmapped in input order.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10")

        Assert.Equal({"del", "ins", "delR"}, UnmappedNames("reads-ref.unmapped"))
    End Sub

    <Fact>
    Sub TrimCutsReadsBeforeMapping()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms, False)
        Dim reads As New List(Of Cut)(cuts)
        reads.Add(New Cut With {.Name = "short", .Seq = "ACG"})
        WriteReads("reads.fq", "FASTQ", reads)

        ' With -T5,40 each read keeps 40 bases from offset 5, so hits move 5 bases along the
        ' reference on both strands. A reverse read cut from pos to pos+49 keeps read bases 5 to
        ' 44, which lie at pos+44 down to pos+5. Every substitution sits between read offsets 18
        ' and 43, so mismatch counts stay as written.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "-T5,40")

        Dim trimmed = cuts.Select(Function(c)
                                      Dim t As Cut = c.Copy
                                      t.Seq = c.Seq.Substring(5, 40)
                                      t.Pos += 5
                                      Return t
                                  End Function)
        AssertHits(ReadHits("reads-ref.fanse3"), trimmed, RefHeaders)
        Assert.Equal({"short" & vbTab & "G"}, File.ReadAllLines("reads-ref.unmapped"))
    End Sub

    <Fact>
    Sub RenameNumbersReads()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)

        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "--rename")

        AssertHits(ReadHits("reads-ref.fanse3"), Renamed(cuts), RefHeaders)
        ' Under --rename reads are numbered in file order, so the twelve cuts become 1 to 12 and
        ' the random reads 13 to 15.
        Assert.Equal({"13", "14", "15"}, UnmappedNames("reads-ref.unmapped"))
    End Sub

    <Fact>
    Sub UnidirectionalMapsOneStrand()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)

        ' -U1 maps only the forward strand and -U2 only the reverse. A cut has Reverse set when
        ' its index mod 4 is 2 or 3.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "-U1")
        AssertHits(ReadHits("reads-ref.fanse3"), cuts.Where(Function(c) Not c.Reverse), RefHeaders)

        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "-U2")
        AssertHits(ReadHits("reads-ref.fanse3"), cuts.Where(Function(c) c.Reverse), RefHeaders)
    End Sub

    <Fact>
    Sub ErrorsAllowedAsCountOrFractionOfReadLength()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)
        ' -E0 allows no mismatch, so only the cuts with no substitutions map: those whose index
        ' mod 3 is 0.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "-E0")
        AssertHits(ReadHits("reads-ref.fanse3"), cuts.Where(Function(c) c.Mismatches = 0), RefHeaders)

        ' 5% of 50 bases allows 2 mismatches (2.5 rounds to even), 5% of 90 bases allows 4 (4.5).
        Dim refs() As String = StandardRefs()
        ' s2 and l4 carry as many substitutions as 5% allows, while s3 and l5 carry one more, so
        ' only reads 0 and 2 map.
        Dim reads As New List(Of Cut) From {
            CutRead("s2", refs, 0, 100, 50, False, 5, 25), CutRead("s3", refs, 0, 300, 50, False, 5, 25, 45),
            CutRead("l4", refs, 1, 500, 90, True, 5, 25, 45, 65), CutRead("l5", refs, 1, 700, 90, True, 5, 25, 45, 65, 85)}
        WriteReads("reads.fq", "FASTQ", reads)
        ' A percent sign, a p suffix and a plain fraction all give the same limit.
        For Each e In {"-E5%", "-E5p", "-E0.05"}
            RunMapper("-Rref.fa", "-Dreads.fq", "-S10", e)
            AssertHits(ReadHits("reads-ref.fanse3"), {reads(0), reads(2)}, RefHeaders)
        Next
    End Sub

    <Fact>
    Sub MaskTurnsLowerCaseReferenceIntoN()
        Dim refs() As String = StandardRefs()
        ' Lower-cases r1 bases 10000 to 10199. The masked read at 10050 to 10099 falls inside that
        ' stretch, while the plain read comes from r2. CutRead upper-cases its bases, so the read
        ' itself is unchanged.
        refs(0) = refs(0).Substring(0, 10000) & refs(0).Substring(10000, 200).ToLower & refs(0).Substring(10200)
        NewFolder()
        WriteFastaRef("ref.fa", {"r1", "r2"}, refs)
        Dim masked As Cut = CutRead("masked", refs, 0, 10050, 50, False)
        Dim plain As Cut = CutRead("plain", refs, 1, 10050, 50, True)
        WriteReads("reads.fq", "FASTQ", {masked, plain})

        ' Without masking, lower-case reference bases match like upper-case ones.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10")
        AssertHits(ReadHits("reads-ref.fanse3"), {masked, plain}, {"r1", "r2"})

        ' Both spellings of the mask switch stop the masked read from mapping, leaving only the
        ' plain one.
        For Each sw In {"--mask", "-M1"}
            RunMapper("-Rref.fa", "-Dreads.fq", "-S10", sw)
            AssertHits(ReadHits("reads-ref.fanse3"), {plain}, {"r1", "r2"})
        Next
    End Sub

    <Fact>
    Sub SmallBatchesGiveTheSameResults()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10")
        Dim oneBatch As String = File.ReadAllText("reads-ref.fanse3")

        ' A tiny -H value splits the fifteen reads over four batches according to the log. The
        ' output must still match the single-batch run byte for byte, with hits and unmapped reads
        ' in input order.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "-H0.000004")

        Assert.Equal(oneBatch, File.ReadAllText("reads-ref.fanse3"))
        Assert.Equal(cuts.Select(Function(c) c.Name), ReadHits("reads-ref.fanse3").Keys)
        Assert.Equal(randoms.Select(Function(r) r.Name), UnmappedNames("reads-ref.unmapped"))
        Dim log() As String = File.ReadAllLines("reads-ref.log")
        Assert.Equal(4, log.Count(Function(l) l.StartsWith("Batch #")))
    End Sub

    <Fact>
    Sub OneThreadGivesTheSameResultsAsTwo()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms)
        ' Asking for four cores brings a notice that the free version uses at most two, and the
        ' run still writes every hit.
        RunMapper("-Rref.fa", "-Dreads.fq", "-S10", "-C4")
        Dim twoThreads As String = File.ReadAllText("reads-ref.fanse3")
        Assert.Contains("free-version supports up to 2 cores", File.ReadAllText("reads-ref.log"))
        AssertHits(ReadHits("reads-ref.fanse3"), cuts, RefHeaders)

        ' A one-core run and a --test run must write exactly the same text as the two-core run.
        For Each sw In {"-C1", "--test"}
            RunMapper("-Rref.fa", "-Dreads.fq", "-S10", sw)
            Assert.Equal(twoThreads, File.ReadAllText("reads-ref.fanse3"))
        Next
    End Sub

    <Fact>
    Sub SeedLengthAndLongestRead()
        Dim cuts As List(Of Cut) = Nothing, randoms As List(Of Cut) = Nothing
        WriteStandard(cuts, randoms, False)
        Dim refs() As String = StandardRefs()
        Dim reads As New List(Of Cut)(cuts)
        ' A 1500-base read on the reverse strand of r2 with three substitutions, within the -L1600
        ' limit.
        reads.Add(CutRead("long", refs, 1, 20000, 1500, True, 100, 700, 1400))
        reads.Add(CutRead("short", refs, 0, 20000, 11, False))
        WriteReads("reads.fq", "FASTQ", reads)

        RunMapper("-Rref.fa", "-Dreads.fq", "-S12", "-L1600")

        ' The 11-base read is shorter than the 12-base seed set by -S12, and it is the only read
        ' left unmapped.
        AssertHits(ReadHits("reads-ref.fanse3"), reads.Take(reads.Count - 1), RefHeaders)
        Assert.Equal({"short"}, UnmappedNames("reads-ref.unmapped"))
    End Sub
End Class
