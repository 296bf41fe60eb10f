''' <summary>
''' Makes references and reads in a fresh working folder, runs the mapper there and reads its
''' results back.
''' </summary>
Public Module TestData
    Public Class Cut
        Public Name, Seq As String
        Public RefIndex, Pos, Mismatches As Integer
        Public Reverse As Boolean

        Public Function Copy() As Cut
            Return DirectCast(MemberwiseClone(), Cut)
        End Function
    End Class

    Public Class Hit
        Public Name, Read, Align, Strand, RefName, Positions As String
        Public Mismatches, Count As Integer
    End Class

    Public Function RandomSeq(ByVal rnd As Random, ByVal n As Integer) As String
        Dim sb As New StringBuilder(n)
        For i = 1 To n
            sb.Append("ACGT"(rnd.Next(4)))
        Next
        Return sb.ToString
    End Function

    Public Function RevComp(ByVal s As String) As String
        Dim c() As Char = s.ToCharArray
        Array.Reverse(c)
        For i = 0 To c.Length - 1
            c(i) = "TGCA"("ACGT".IndexOf(Char.ToUpper(c(i))))
        Next
        Return New String(c)
    End Function

    ''' <summary>
    ''' Cuts len bases at pos (on the reverse strand: their reverse complement), then changes the
    ''' read's bases at subs to another base.
    ''' </summary>
    Public Function CutRead(ByVal name As String, ByVal refs() As String, ByVal refIndex As Integer, ByVal pos As Integer,
                            ByVal len As Integer, ByVal reverse As Boolean, ParamArray subs() As Integer) As Cut
        Dim s As String = refs(refIndex).Substring(pos, len).ToUpper
        If reverse Then s = RevComp(s)
        Dim c() As Char = s.ToCharArray
        For Each p In subs
            c(p) = If(c(p) = "A"c, "C"c, "A"c)
        Next
        Return New Cut With {.Name = name, .Seq = New String(c), .RefIndex = refIndex, .Pos = pos,
                             .Mismatches = subs.Length, .Reverse = reverse}
    End Function

    ''' <summary>
    ''' Two 30 kb references and reads of 50 bases cut from both strands of both, with 0 to 2
    ''' substitutions, plus three random reads named rnd1 to rnd3 that map nowhere.
    ''' </summary>
    Public Function StandardReads(ByVal refs() As String, ByRef randoms As List(Of Cut)) As List(Of Cut)
        Dim rnd As New Random(7)
        Dim cuts As New List(Of Cut)
        For i = 0 To 11
            Dim subs As New List(Of Integer)
            For k = 1 To i Mod 3
                subs.Add(2 + 15 * k + i)
            Next
            cuts.Add(CutRead("read" & (i + 1), refs, i Mod 2, 1000 + 2300 * i, 50, i Mod 4 >= 2, subs.ToArray))
        Next
        randoms = New List(Of Cut)
        For i = 1 To 3
            randoms.Add(New Cut With {.Name = "rnd" & i, .Seq = RandomSeq(rnd, 50)})
        Next
        Return cuts
    End Function

    Public ReadOnly RefHeaders() As String = {"chrA first test record", "chrB second test record"}

    ''' <summary>
    ''' Writes ref.fa (StandardRefs headed by RefHeaders) and, if withReads, the standard cuts
    ''' then the random reads as reads.fq in a new working folder.
    ''' </summary>
    Public Function WriteStandard(ByRef cuts As List(Of Cut), ByRef randoms As List(Of Cut), Optional ByVal withReads As Boolean = True) As String
        Dim refs() As String = StandardRefs()
        Dim d As String = NewFolder()
        WriteFastaRef("ref.fa", RefHeaders, refs)
        cuts = StandardReads(refs, randoms)
        If withReads Then WriteReads("reads.fq", "FASTQ", cuts.Concat(randoms))
        Return d
    End Function

    ''' <summary>
    ''' A new copy of the two 30 kb references that every test maps onto (seed 1).
    ''' </summary>
    Public Function StandardRefs() As String()
        Dim rnd As New Random(1)
        Return {RandomSeq(rnd, 30000), RandomSeq(rnd, 30000)}
    End Function

    ''' <summary>
    ''' Writes each reference as a FASTA record headed by its name and a description, in lines of
    ''' 60 bases.
    ''' </summary>
    Public Sub WriteFastaRef(ByVal fn As String, ByVal names() As String, ByVal refs() As String)
        Dim sb As New StringBuilder
        For i = 0 To refs.Length - 1
            sb.Append(">" & names(i) & vbLf)
            For p = 0 To refs(i).Length - 1 Step 60
                sb.Append(refs(i).Substring(p, Math.Min(60, refs(i).Length - p)) & vbLf)
            Next
        Next
        File.WriteAllText(fn, sb.ToString)
    End Sub

    Public Sub WriteReads(ByVal fn As String, ByVal format As String, ByVal reads As IEnumerable(Of Cut))
        Dim sb As New StringBuilder
        For Each r In reads
            Select Case format
                Case "FASTQ"
                    sb.Append("@" & r.Name & vbLf & r.Seq & vbLf & "+" & vbLf & New String("I"c, r.Seq.Length) & vbLf)
                Case "FASTA"
                    sb.Append(">" & r.Name & vbLf & r.Seq & vbLf)
                Case "NUC"
                    sb.Append(r.Seq & vbLf)
                Case "NAMENUC"
                    sb.Append(r.Name & vbTab & r.Seq & vbLf)
            End Select
        Next
        File.WriteAllText(fn, sb.ToString)
    End Sub

    ''' <summary>
    ''' FQC: three bases a byte as 32 + d0 + 6*d1 + 36*d2 with A=1, T=2, C=3, G=4, N=5 and 0 as
    ''' padding, one read a line ended by byte 10.
    ''' </summary>
    Public Sub WriteFqc(ByVal fn As String, ByVal reads As IEnumerable(Of Cut))
        Dim b As New List(Of Byte)
        For Each r In reads
            For p = 0 To r.Seq.Length - 1 Step 3
                Dim v As Integer = 32
                For d = 0 To 2
                    If p + d < r.Seq.Length Then v += ("ATCGN".IndexOf(r.Seq(p + d)) + 1) * CInt(6 ^ d)
                Next
                b.Add(CByte(v))
            Next
            b.Add(10)
        Next
        File.WriteAllBytes(fn, b.ToArray)
    End Sub

    ''' <summary>
    ''' Makes an empty working folder and makes it the current one, so that runs use relative names.
    ''' </summary>
    Public Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "fanse3test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Directory.SetCurrentDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Runs the mapper as the program does after its start checks, and returns what it printed.
    ''' </summary>
    Public Function RunMapper(ParamArray args() As String) As String
        Dim argv As New List(Of String) From {"FANSe3free.exe"}
        argv.AddRange(args)
        Dim saved As TextWriter = Console.Out
        Dim sw As New StringWriter
        Console.SetOut(sw)
        Try
            FANSe3free.Run(argv.ToArray)
        Finally
            Console.SetOut(saved)
        End Try
        Return sw.ToString
    End Function

    Public Function ReadHits(ByVal fn As String) As Dictionary(Of String, Hit)
        Dim lines() As String = File.ReadAllLines(fn)
        Dim hits As New Dictionary(Of String, Hit)
        For i = 0 To lines.Length - 1 Step 2
            Dim a() As String = lines(i).Split(vbTab(0))
            Dim b() As String = lines(i + 1).Split(vbTab(0))
            hits.Add(a(0), New Hit With {.Name = a(0), .Read = a(1), .Align = a(2), .Strand = b(0), .RefName = b(1),
                     .Mismatches = CInt(b(2)), .Positions = b(3), .Count = CInt(b(4))})
        Next
        Return hits
    End Function

    ''' <summary>
    ''' Checks that every cut read has one record, at the place it was cut from, and no other.
    ''' </summary>
    Public Sub AssertHits(ByVal hits As Dictionary(Of String, Hit), ByVal cuts As IEnumerable(Of Cut), ByVal refNames() As String)
        Assert.Equal(cuts.Select(Function(c) c.Name).OrderBy(Function(n) n), hits.Keys.OrderBy(Function(n) n))
        For Each c In cuts
            Dim h As Hit = hits(c.Name)
            Assert.Equal(c.Seq, h.Read)
            Assert.Equal(If(c.Reverse, "R", "F"), h.Strand)
            Assert.Equal(refNames(c.RefIndex), h.RefName)
            Assert.Equal(c.Mismatches, h.Mismatches)
            Assert.Equal(c.Pos.ToString, h.Positions)
            Assert.Equal(1, h.Count)
        Next
    End Sub

    Public Function UnmappedNames(ByVal fn As String) As String()
        Return File.ReadAllLines(fn).Select(Function(l) l.Split(vbTab(0))(0)).ToArray
    End Function
End Module
