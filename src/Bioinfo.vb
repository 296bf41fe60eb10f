' Reads and parses common sequence and annotation files (FASTA, FASTQ, refFlat, refLink, IPI
' cross-references, GenBank bacterial features, GTF, SNP and mutation tables, FANSe mapping
' output), converts nucleotides and codons to numeric IDs, and aligns short sequences.
' BioinfoStartUp fills the shared tables codonID_letter, ntIndex, ReverseComplementIndex and the
' hg19 arrays, so it must run before ID2Codon or any ReverseCompliment overload. Several FASTA and
' FASTQ readers count records in a first pass and fill a second-pass array from slot 1, normally
' leaving slot 0 empty. The alignment functions fill a score matrix, take its best cell, trace
' back to build column-aligned rows and summarise them in AlignmentResultStru, with GenerateAligns
' building the marker row for the banded variants. JudgeSeqFormat writes the shared FQB fields,
' and CompressFANSe2 sorts a FANSe file through SortFANSeResult before packing it into the two
' files DecompressFANSe2 reads back.
Imports System.IO
Imports System.Text

''' <summary>
''' All members are Public and module-scoped, so the tables below are one shared copy for the whole
''' program; they hold zeros and Nothing until BioinfoStartUp fills them.
''' </summary>
Public Module Bioinfo
    '本模块包含了生物信息相关的结构，常数和函数。
    '
    '主要提供了各种生物信息文件的读写函数，主要包括：
    '序列文件（FASTA,FASTQ,text)、常见SNP库、变异列表、
    '基因注释文件（ refFlat, GTF, 细菌注释)、比对输出文件等
    '
    '此外针对DNA序列的转录/翻译、反向互补、密码子用法分析，以及短序列
    '的直接比较功能也包括在本模块内。
    '
    '将本模块与项目相对剥离的目的是为了节省程序开发的工作量，即可以整体复制到其它项目；
    '也方便了大批量程序升级时统一对核心代码的编写和修改。
    Public FQB As FQBstru                           'FQB格式要用到的

    ''' <summary>
    ''' The index is Codon2ID's value, 16×first + 4×second + third with T=0, C=1, A=2, G=3, so ID 27
    ''' is CAG (16×1 + 4×2 + 3).
    ''' </summary>
    Public codonID_letter(63) As String             '密码子的字母形式列表，例如第一个codon，即ID为0的，是TTT，以此类推
    ''' <summary>
    ''' Slots 0 to 21 are chr1 to chr22, slot 22 is chrX and slot 23 is chrY.
    ''' </summary>
    Public chrList_hg19(23) As String               'hg19版的染色体名称列表，例如第二个染色体为"chr2"
    ''' <summary>
    ''' Parallel to chrList_hg19: the same index names the same chromosome.
    ''' </summary>
    Public chrLength_hg19(23) As Integer            'hg19版的染色体长度

    ''' <summary>
    ''' Indexed by ASCII code and filled for A, C, G, T, U in both cases plus '-' (4); every other
    ''' code stays 0, the same value T and U get, so a caller that must tell unknown characters
    ''' apart has to filter them first.
    ''' </summary>
    Public ntIndex(127) As Integer                  'ASCII码转ntID的查询表
    ''' <summary>
    ''' Maps a byte to its complement and is the identity for everything except ACGTU in both cases;
    ''' with 128 slots, only bytes 0 to 127 can be looked up.
    ''' </summary>
    Public ReverseComplementIndex(127) As Byte

    ''' <summary>
    ''' One CDS row from BacteriaCDSread; indices holds the integers of the comma-separated fourth
    ''' column.
    ''' </summary>
    Public Structure BacteriaCDSstru
        Dim gene As String
        Dim product As String
        Dim codon_start As Integer
        Dim indices() As Integer
        Dim protein_ID As String
        Dim db_xref As String
    End Structure

    ''' <summary>
    ''' Shared by the FASTA and FASTQ readers; FASTQquality is filled only by the FASTQ readers and
    ''' PrefilterOneRead.
    ''' </summary>
    Public Structure FASTAstru
        Dim FASTAname As String
        Dim FASTAseq As String
        Dim FASTQquality As String
    End Structure

    ''' <summary>
    ''' Filled by JudgeSeqFormat from a file starting with "#FQB": maxlen is the UInt16 in bytes 4
    ''' and 5, and lenbyte is 1 when maxlen is at most 255, 2 otherwise.
    ''' </summary>
    Public Structure FQBstru
        Dim maxlen As Integer
        Dim lenbyte As Integer
    End Structure

    ''' <summary>
    ''' One transcript from ReadGTF_transcript; type is that function's second tab column, and
    ''' txStart is not set there.
    ''' </summary>
    Public Structure GTFStru
        Dim chromosome As String
        Dim type As String
        Dim strand As String
        Dim gene_id As String
        Dim transcript_id As String
        Dim gene_name As String
        Dim gene_biotype As String
        Dim protein_id As String
        Dim txStart As Integer
    End Structure

    ''' <summary>
    ''' Each *Int field is the numeric tail of the id text beside it, read with Val after the
    ''' prefix; the text is empty and the number 0 when the prefix is absent.
    ''' </summary>
    Public Structure IPIxrefStru
        Dim IPIid As String
        Dim IPIidInt As Long
        Dim SwissProtID As String
        Dim TrEMBLid As String
        Dim TrEMBLidInt As Long
        Dim RefSeqID As String
        Dim RefSeqIDInt As Long
        Dim HITid As String
        Dim HITidInt As Long
        Dim giID As String
        Dim giIDInt As Long
    End Structure

    ''' <summary>
    ''' count holds the four integers of columns 4 to 7 read by ReadMutationList.
    ''' </summary>
    Public Structure MutationStru
        Dim name As String
        Dim pos As Integer
        Dim ori_nt As String
        Dim mut_nt As String
        Dim count() As Integer
        Dim flag As Integer
        Dim p_value As Double
    End Structure

    ''' <summary>
    ''' geneStart and geneEnd come from a gene feature line, CDSstart and CDSend from a following
    ''' CDS line; geneType keeps the last feature keyword seen for the gene.
    ''' </summary>
    Public Structure NCBIbacteriaAnnotationStru
        Dim geneStart As Integer
        Dim geneEnd As Integer
        Dim compliment As Boolean
        Dim geneName As String
        Dim geneLocusTag As String
        Dim geneID As String
        Dim geneType As String
        Dim CDSstart As Integer
        Dim CDSend As Integer
        Dim Product As String
        Dim protein_ID As String
        Dim Note As String
    End Structure

    ''' <summary>
    ''' Anfang and Ende are the two numbers around '..', compliment is True for a complement(...)
    ''' location.
    ''' </summary>
    Public Structure StartEndComplimentStru
        Dim Anfang As Integer
        Dim Ende As Integer
        Dim compliment As Boolean
    End Structure

    ''' <summary>
    ''' exonStarts and exonEnds have exonCount + 1 slots of which 0 to exonCount - 1 are used;
    ''' exonLength is the summed exon length.
    ''' </summary>
    Public Structure UCSCrefFlatFormat
        Dim geneName As String
        Dim name As String
        Dim chr As String
        Dim strand As Char
        Dim txStart As UInteger
        Dim txEnd As UInteger
        Dim cdsStart As UInteger
        Dim cdsEnd As UInteger
        Dim exonCount As UInteger
        Dim exonStarts() As UInteger
        Dim exonEnds() As UInteger
        Dim exonLength As UInteger
    End Structure

    ''' <summary>
    ''' mrnaAccInt and protAccInt are the numbers after the three-character prefix of mrnaAcc and
    ''' protAcc.
    ''' </summary>
    Public Structure UCSCrefLinkStru
        Dim name As String
        Dim product As String
        Dim mrnaAcc As String
        Dim mrnaAccInt As Long
        Dim protAcc As String
        Dim protAccInt As Long
        Dim geneID As UInteger
        Dim prodID As UInteger
        Dim locusLinkId As UInteger
        Dim omimId As UInteger
    End Structure

    ''' <summary>
    ''' simpleSNPread fills every field except assembly.
    ''' </summary>
    Public Structure simpleSNPstru
        Dim rs As String
        Dim alleles As String
        Dim ClinSig As String
        Dim assembly As String
        Dim chr As String
        Dim pos As UInteger
    End Structure


    ''' <summary>
    ''' Run once before anything reads codonID_letter, ntIndex, ReverseComplementIndex or the hg19
    ''' arrays; running it again only rewrites the same values.
    ''' </summary>
    Public Sub BioinfoStartUp()
        'primer的计算需要的查询表
        Dim i, j, k As Integer
        Dim nts As String

        ' The TCAG order gives the digits T=0, C=1, A=2, G=3 used by Codon2ID and nt2ID, so
        ' codonID_letter(16i + 4j + k) is their inverse: i=2, j=0, k=3 gives slot 35, ATG.
        nts = "TCAG"
        For i = 0 To 3
            For j = 0 To 3
                For k = 0 To 3
                    codonID_letter(16 * i + 4 * j + k) = nts(i) & nts(j) & nts(k)
                Next
            Next
        Next

        ' Same digits as nt2ID, so either can index a 4-row table; lowercase letters are mapped
        ' too.
        ntIndex(Asc("A")) = 2
        ntIndex(Asc("C")) = 1
        ntIndex(Asc("G")) = 3
        ntIndex(Asc("T")) = 0
        ntIndex(Asc("U")) = 0

        ntIndex(Asc("a")) = 2
        ntIndex(Asc("c")) = 1
        ntIndex(Asc("g")) = 3
        ntIndex(Asc("t")) = 0
        ntIndex(Asc("u")) = 0

        ' The gap gets a fifth index, 4, so it cannot be mistaken for a base.
        ntIndex(Asc("-")) = 4

        ' Identity first, so N, X, digits and every other byte pass through ReverseCompliment
        ' unchanged.
        For i = 0 To 127
            ReverseComplementIndex(i) = i
        Next
        ReverseComplementIndex(Asc("A")) = Asc("T")
        ReverseComplementIndex(Asc("C")) = Asc("G")
        ReverseComplementIndex(Asc("G")) = Asc("C")
        ReverseComplementIndex(Asc("T")) = Asc("A")
        ' U complements to A, and A complements to T, so reverse-complemented RNA comes back as
        ' DNA letters.
        ReverseComplementIndex(Asc("U")) = Asc("A")

        ReverseComplementIndex(Asc("a")) = Asc("t")
        ReverseComplementIndex(Asc("c")) = Asc("g")
        ReverseComplementIndex(Asc("g")) = Asc("c")
        ReverseComplementIndex(Asc("t")) = Asc("a")
        ReverseComplementIndex(Asc("u")) = Asc("a")

        ReverseComplementIndex(Asc("-")) = Asc("-")

        ' i + 1 because slot 0 holds chr1.
        For i = 0 To 21
            chrList_hg19(i) = "chr" & (i + 1).ToString
        Next
        chrList_hg19(22) = "chrX"
        chrList_hg19(23) = "chrY"

        ' Twenty-four comma-separated lengths in the order of chrList_hg19, converted with Val
        ' into chrLength_hg19.
        Dim s As String = "249250621,243199373,198022430,191154276,180915260,171115067,159138663,146364022,141213431,135534747," & _
            "135006516,133851895,115169878,107349540,102531392,90354753,81195210,78077248,59128983,63025520,48129895,51304566,155270560,59373566"
        Dim chrLength() As String = s.Split(",")
        For i = 0 To 23
            chrLength_hg19(i) = Val(chrLength(i))
        Next

    End Sub

    ''' <summary>
    ''' Two passes over the file: the first counts header lines (trimmed lines starting with '&gt;')
    ''' to size the array, the second fills records 1 to j, so slot 0 stays empty unless the file
    ''' has no header. Sequence lines keep only letters via MakeItRAW_letter and are uppercased
    ''' unless masked is True, which keeps lowercase. Text before the first header is gathered and
    ''' then dropped at that header; with no header at all it ends up in slot 0.
    ''' </summary>
    Public Function FASTAread(ByVal filename As String, Optional ByVal masked As Boolean = False) As FASTAstru()

        Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As StreamReader = New StreamReader(fs)
        Dim line As String
        Dim i As Integer, j As Integer = 0
        Dim FASTA() As FASTAstru
        ' One builder serves every record: its text is copied out and the builder cleared at each
        ' header, so the 10,000,000-character capacity is allocated only once.
        Dim sb As New StringBuilder(10000000)

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                ' Blank lines are skipped in both passes, and trimming lets a header with leading
                ' spaces count.
                If line(0) = ">" Then j += 1
            End If
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()
        ReDim FASTA(j)

        i = 0
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then
                    ' A header closes the previous record; i = 0 means no record is open yet.
                    If i > 0 Then
                        FASTA(i).FASTAseq = sb.ToString
                    End If

                    i += 1
                    ' Mid from position 2 keeps everything after '>' unchanged, spaces included.
                    FASTA(i).FASTAname = Mid(line, 2)
                    sb.Clear()

                Else
                    If masked Then
                        sb.Append(MakeItRAW_letter(line))
                    Else
                        sb.Append(MakeItRAW_letter(line).ToUpper)
                    End If
                End If
            End If
        End While
        ' The last record has no following header to close it, so its sequence is stored here.
        FASTA(i).FASTAseq = sb.ToString

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        Return FASTA

    End Function

    ''' <summary>
    ''' Collects header texts without '&gt;' in one pass into slots 1 to i, slot 0 staying Nothing.
    ''' Unlike FASTAread, lines are not trimmed and a lone '&gt;' is not counted. With no headers
    ''' the result is a single Nothing element.
    ''' </summary>
    Public Function FASTAnameRead(ByVal filename As String) As String()

        Dim line As String
        Dim i As Integer, imax As Integer = 10000
        Dim namearray(imax) As String
        Dim fs As FileStream
        Dim sr As StreamReader
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        i = 0
        While Not sr.EndOfStream
            line = sr.ReadLine
            If line.Length > 1 AndAlso line.StartsWith(">") Then
                i += 1
                ' Capacity doubles when the count passes it: the 10,001st name grows the array
                ' from 10,001 to 20,001 slots.
                If i > imax Then
                    imax *= 2
                    ReDim Preserve namearray(imax)
                End If
                namearray(i) = line.Substring(1)
            End If
        End While
        sr.Close()
        fs.Close()

        ' Cuts the spare capacity so the upper bound equals the name count.
        ReDim Preserve namearray(i)
        Return namearray

    End Function

    ''' <summary>
    ''' Same two-pass layout as FASTAread, but every sequence character is uppercased and
    ''' normalised: '.' and '-' are dropped, A, C, G, T kept, U written as T and anything else as X.
    ''' The line "Gu.c-N" becomes "GTCX".
    ''' </summary>
    Public Function FASTAreadtRNAmod(ByVal filename As String) As FASTAstru()

        Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As StreamReader = New StreamReader(fs)
        Dim line As String
        Dim i As Integer, j As Integer = 0
        Dim p As Integer
        Dim FASTA() As FASTAstru
        Dim sb As New StringBuilder(1000)

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then j += 1
            End If
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()
        ReDim FASTA(j)
        Dim bc(-1) As Byte

        i = 0
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then
                    If i > 0 Then
                        FASTA(i).FASTAseq = sb.ToString
                    End If

                    i += 1
                    FASTA(i).FASTAname = Mid(line, 2)
                    ' Each record gets a new builder; the previous one's text is already copied
                    ' into FASTAseq.
                    sb = New StringBuilder(1000)

                Else
                    'convert if U
                    bc = Encoding.ASCII.GetBytes(line.ToUpper)
                    ' Non-ASCII characters arrive here as '?' from the ASCII encoder and therefore
                    ' become X.
                    For p = 0 To bc.GetUpperBound(0)
                        Select Case bc(p)
                            Case Asc(".")
                            Case Asc("-")
                            Case Asc("A"), Asc("C"), Asc("G"), Asc("T")
                                sb.Append(Chr(bc(p)))
                            Case Asc("U")
                                sb.Append("T")
                            Case Else
                                sb.Append("X")
                        End Select
                    Next

                End If
            End If
        End While
        FASTA(i).FASTAseq = sb.ToString

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        Return FASTA

    End Function

    ''' <summary>
    ''' Like FASTAread with masked = True, keeping case, except that a new 10,000,000-capacity
    ''' builder is created for each record; the builder exists only from the first header on, so the
    ''' file must begin with a header line.
    ''' </summary>
    Public Function FASTAreadMasked(ByVal filename As String) As FASTAstru()

        Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As StreamReader = New StreamReader(fs)
        Dim line As String
        Dim i As Integer, j As Integer = 0
        Dim FASTA() As FASTAstru
        Dim sb As StringBuilder

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then j += 1
            End If
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()
        ReDim FASTA(j)

        i = 0
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then
                    If i > 0 Then
                        FASTA(i).FASTAseq = sb.ToString
                    End If

                    i += 1
                    FASTA(i).FASTAname = Mid(line, 2)
                    sb = New StringBuilder(10000000)

                Else
                    ' Only letters are appended, and soft-masked lowercase bases stay lowercase.
                    sb = sb.Append(MakeItRAW_letter(line))
                End If
            End If
        End While
        FASTA(i).FASTAseq = sb.ToString

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        Return FASTA

    End Function


    ''' <summary>
    ''' Keeps every character of a sequence line, digits and punctuation included, only trimming
    ''' each line and later removing inner spaces. Records fill slots 1 to j; lines before the first
    ''' header go to slot 0, which the space removal below does not touch.
    ''' </summary>
    Public Function FASTAread_allChar(ByVal filename As String) As FASTAstru()
        'print all char include digits and spaces
        Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As StreamReader = New StreamReader(fs)
        Dim line As String
        Dim i As Integer, j As Integer = 0
        Dim FASTA() As FASTAstru

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then j += 1
            End If
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()
        ReDim FASTA(j)

        i = 0
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            line = Trim(sr.ReadLine)
            If line.Length > 0 Then
                If line(0) = ">" Then
                    i += 1
                    FASTA(i).FASTAname = Mid(line, 2)
                Else
                    ' Appended by string concatenation, one new string per line.
                    FASTA(i).FASTAseq &= Trim(line)
                End If
            End If
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        ' Removes spaces inside lines that Trim left; runs on records 1 to j only.
        For i = 1 To j
            FASTA(i).FASTAseq = FASTA(i).FASTAseq.Replace(" ", "")
        Next

        Return FASTA

    End Function

    ''' <summary>
    ''' Expects exactly two lines per record, a header and then one sequence line, with no blank
    ''' lines; neither part is trimmed or filtered.
    ''' </summary>
    Public Function FASTAread_simple(ByVal filename As String) As FASTAstru()

        Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As StreamReader = New StreamReader(fs)
        Dim line As String
        Dim i As Integer, j As Integer = 0
        Dim FASTA() As FASTAstru

        ' Two ReadLine calls per iteration, so j is the number of line pairs rounded up: 6 lines
        ' give j = 3 and an array of 4 slots.
        While Not sr.EndOfStream
            line = sr.ReadLine
            line = sr.ReadLine
            j += 1
        End While

        sr.Close()
        fs.Close()

        ReDim FASTA(j)

        i = 0
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            i += 1
            ' Mid from position 2 drops the first character of the header line.
            FASTA(i).FASTAname = Mid(sr.ReadLine, 2)
            'header line as the name
            FASTA(i).FASTAseq = sr.ReadLine()
            'sequence line as the sequence, no more treatment neither on name nor on seq.

        End While

        sr.Close()
        fs.Close()

        Return FASTA

    End Function


    ''' <summary>
    ''' Four lines per record: header, sequence, a separator line that is read and discarded, and
    ''' quality. Records fill slots 1 to j.
    ''' </summary>
    Public Function FASTQread_simple(ByVal filename As String) As FASTAstru()

        Dim fs As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As StreamReader = New StreamReader(fs)
        Dim line As String
        Dim i As Integer, j As Integer = 0
        Dim FASTQ() As FASTAstru

        While Not sr.EndOfStream
            ' A short final group still counts as one record, so 8 lines give j = 2 and 9 lines j
            ' = 3.
            For i = 1 To 4
                line = sr.ReadLine
            Next
            j += 1
        End While

        sr.Close()
        fs.Close()

        ReDim FASTQ(j)

        i = 0
        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            i += 1
            FASTQ(i).FASTAname = Mid(sr.ReadLine, 2)
            'header line as the name
            FASTQ(i).FASTAseq = sr.ReadLine()
            'sequence line as the sequence, no more treatment neither on name nor on seq.
            line = sr.ReadLine()
            FASTQ(i).FASTQquality = sr.ReadLine()
        End While

        sr.Close()
        fs.Close()

        Return FASTQ

    End Function

    ''' <summary>
    ''' Returns records Anfang to Ende, counted from 1 by header line, in slots 1 to Ende - Anfang +
    ''' 1 with slot 0 empty: Anfang 3 and Ende 5 fill slots 1 to 3 with the third to fifth records.
    ''' </summary>
    Public Function FASTQread(ByVal filename As String, ByVal Anfang As Long, ByVal Ende As Long) As FASTAstru()

        'Ende auf 0 setzen, wenn vollständiges File verlangt.

        Dim fs As FileStream
        Dim sr As StreamReader
        Dim line As String
        Dim i As Integer, j As Integer
        Dim FASTQ() As FASTAstru

        ' Here the whole file is read once into memory to set Ende to its line count over four,
        ' because a quality line can hold '@' too.
        If Ende = 0 Then
            ' For a full read the record count comes from line breaks, not from '@' lines: 8 lines
            ' with a final line break give (8 + 3) \ 4 = 2 records, and 7 breaks give 10 \ 4 = 2
            ' as well.
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(fs)
            line = sr.ReadToEnd

            j = 0
            i = -1
            Do
                i = line.IndexOf(vbLf, i + 1)
                If i >= 0 Then j += 1
            Loop While i >= 0

            ' A last line without a line break still counts.
            Ende = (j + 3) \ 4

            line = ""
            sr.Close()
            fs.Close()

            sr.Dispose()
            fs.Dispose()

        End If

        ' One slot more than the record count, since slot 0 is left empty.
        ReDim FASTQ(Ende - Anfang + 1)

        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        j = 0

        ' Skips forward until the Anfang-th line starting with '@'; that line stays in line and is
        ' the first header handled by the fill loop.
        Do
            line = sr.ReadLine
            If line.StartsWith("@") Then j += 1
            If j = Anfang Then Exit Do
            ' The file ended before the Anfang-th header, so a one-element empty array is
            ' returned.
            If sr.EndOfStream Then sr.Close() : Return New FASTAstru(0) {}
        Loop

        j = 0

        Do
            ' A line that does not start with '@' is skipped; a header line consumes the next
            ' three lines as sequence, separator and quality.
            If line.StartsWith("@") Then
                j += 1
                FASTQ(j).FASTAname = Mid(line, 2)
                'header line as the name
                FASTQ(j).FASTAseq = sr.ReadLine()
                'sequence line as the sequence, no more treatment neither on name nor on seq.
                line = sr.ReadLine()
                FASTQ(j).FASTQquality = sr.ReadLine()
            End If

            ' Stops at the end of the file or once Ende - Anfang + 1 records are filled.
            If sr.EndOfStream Or j = Ende - Anfang + 1 Then Exit Do
            line = sr.ReadLine()
        Loop

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        Return FASTQ

    End Function

    ''' <summary>
    ''' Consumes exactly four lines from a reader the caller opens, keeps open and checks for
    ''' EndOfStream before each call; the separator line is discarded.
    ''' </summary>
    Public Function ReadOneFASTQ(ByRef sr As StreamReader) As FASTAstru
        '除非很小的文件，文件特别大的时候不能全部读取，否则内存会爆掉

        Dim FASTQ As FASTAstru

        Dim line As String

        line = sr.ReadLine()
        'header line
        FASTQ.FASTAname = Mid(line, 2)
        'header line as the name
        FASTQ.FASTAseq = sr.ReadLine()
        'sequence line as the sequence, no more treatment neither on name nor on seq.
        line = sr.ReadLine()
        FASTQ.FASTQquality = sr.ReadLine()

        Return FASTQ

    End Function

    ''' <summary>
    ''' Counts lines starting with '&gt;' without trimming, so a header with leading spaces is not
    ''' counted here though FASTAread counts it.
    ''' </summary>
    Public Function FASTArecordCount(ByVal filename As String) As Long

        Dim fs As FileStream
        Dim sr As StreamReader
        Dim line As String
        Dim j As Long = 0

        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            line = sr.ReadLine
            If line.StartsWith(">") Then j += 1
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        Return j

    End Function

    ''' <summary>
    ''' Every line starting with '@' adds one, whatever its place in the four-line record.
    ''' </summary>
    Public Function FASTQrecordCount(ByVal filename As String) As Long

        Dim fs As FileStream
        Dim sr As StreamReader
        Dim line As String
        Dim j As Long = 0

        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        While Not sr.EndOfStream
            line = sr.ReadLine
            If line.StartsWith("@") Then j += 1
        End While

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        Return j

    End Function

    ''' <summary>
    ''' Meant for a one-record file: the first line is the name and the rest of the file, with every
    ''' CR and LF removed, is the sequence, untrimmed and unfiltered; a later '&gt;' line would be
    ''' joined into the sequence.
    ''' </summary>
    Public Function FASTAread_SingleLarge(ByVal filename As String) As FASTAstru

        Dim fs As FileStream
        Dim sr As StreamReader
        Dim name As String
        Dim seq As String
        Dim fasta As FASTAstru

        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        seq = sr.ReadLine
        name = Mid(seq, 2)
        seq = sr.ReadToEnd()
        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()

        ' Removing LF and CR separately handles both Unix and Windows line ends.
        seq = seq.Replace(vbLf, "")
        seq = seq.Replace(vbCr, "")
        '以上转成1行，解决换行问题

        fasta.FASTAname = name
        fasta.FASTAseq = seq

        Return fasta

    End Function

    ''' <summary>
    ''' Two passes: the first sums the trimmed lengths of all lines after the header to size a byte
    ''' array, the second copies each trimmed line's ASCII bytes in at the running offset. Lines
    ''' "ACG" and "TT" give 5 bytes, with "TT" written at offsets 3 and 4.
    ''' </summary>
    Public Function FASTAread_SingleSlow(ByVal filename As String) As FASTAstru

        Dim fs As FileStream
        Dim sr As StreamReader
        Dim name As String
        Dim seq As String
        Dim seqByte As Byte()
        Dim i As Long, imax As Long, j As Long
        Dim sequ() As Byte

        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        seq = sr.ReadLine
        name = Mid(seq, 2)

        imax = 0
        While Not sr.EndOfStream
            imax += Trim(sr.ReadLine).Length
        End While

        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()

        ' With only a header line imax is 0 and the array has no elements, giving an empty
        ' sequence.
        ReDim sequ(imax - 1)

        fs = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        seq = sr.ReadLine()
        i = 0

        While Not sr.EndOfStream
            seq = Trim(sr.ReadLine)
            seqByte = Encoding.ASCII.GetBytes(seq)
            For j = 0 To seq.Length - 1
                sequ(i + j) = seqByte(j)
            Next
            ' After a VB For loop finishes, its counter is one past the last value, so j equals
            ' seq.Length here (0 for an empty line) and i moves to the next free byte.
            i += j

        End While

        sr.Close()
        fs.Close()
        sr.Dispose()
        fs.Dispose()

        FASTAread_SingleSlow.FASTAname = name
        FASTAread_SingleSlow.FASTAseq = Encoding.ASCII.GetString(sequ)
        Return FASTAread_SingleSlow

    End Function

    ''' <summary>
    ''' Reads a refFlat table: one tab-separated line per transcript with gene name, transcript
    ''' name, chromosome, strand, transcript and CDS bounds, exon count and comma lists of exon
    ''' starts and ends. Records fill slots 0 to imax in file order.
    ''' </summary>
    Public Function refFlatRead(ByVal filename As String) As UCSCrefFlatFormat()

        Dim s() As String = IO.File.ReadAllLines(filename)
        Dim i As Integer, j As Integer, imax As Integer
        Dim x() As String, y() As String
        imax = s.GetUpperBound(0)
        ' A last line that is empty is dropped; in VB an empty string compares equal to Nothing.
        If s(imax) = Nothing Then imax -= 1
        Dim refflat(imax) As UCSCrefFlatFormat

        For i = 0 To imax
            x = s(i).Split(vbTab)
            refflat(i).geneName = x(0)
            refflat(i).name = x(1)
            refflat(i).chr = x(2)
            ' A string assigned to a Char keeps its first character, so "+" or "-" becomes the
            ' strand.
            refflat(i).strand = x(3)
            refflat(i).txStart = Val(x(4))
            refflat(i).txEnd = Val(x(5))
            refflat(i).cdsStart = Val(x(6))
            refflat(i).cdsEnd = Val(x(7))

            refflat(i).exonCount = Val(x(8))
            ' One slot more than exonCount; only 0 to exonCount - 1 are filled.
            ReDim refflat(i).exonStarts(refflat(i).exonCount)
            ReDim refflat(i).exonEnds(refflat(i).exonCount)

            'rare occasion of no annotation of exon begin / exon end
            y = x(9).Split(",")
            ' The list usually ends with a comma, so y has exonCount + 1 items and only the first
            ' exonCount are read. An item that does not start with a digit has its first character
            ' dropped before Val: "100,x250," gives 100 and 250.
            For j = 0 To refflat(i).exonCount - 1
                If Char.IsDigit(y(j)(0)) Then
                    refflat(i).exonStarts(j) = Val(y(j))
                Else
                    refflat(i).exonStarts(j) = Val(Mid(y(j), 2))
                End If
            Next

            y = x(10).Split(",")
            ' Here all items are visited and empty ones, such as the one after the trailing comma,
            ' are skipped.
            For j = 0 To y.GetUpperBound(0)
                If y(j).Length > 0 Then

                    If Char.IsDigit(y(j)(0)) Then
                        refflat(i).exonEnds(j) = Val(y(j))
                    Else
                        refflat(i).exonEnds(j) = Val(Mid(y(j), 2))
                    End If

                End If
            Next

            ' Starts 100, 250 and ends 150, 300 give 50 + 50 = 100.
            refflat(i).exonLength = GetRefFlatExonLength(refflat(i))

        Next

        Return refflat

    End Function

    ''' <summary>
    ''' Sorts the records in place by name, as NM2GeneNamewithRefFlat needs; the names are copied
    ''' into a key array so Array.Sort moves each record with its key.
    ''' </summary>
    Public Sub SortRefFlat(ByRef refflat As UCSCrefFlatFormat())

        Dim i As Integer, imax As Integer
        imax = refflat.GetUpperBound(0)
        Dim refflatname(imax) As String
        For i = 0 To imax
            refflatname(i) = refflat(i).name
        Next
        Array.Sort(refflatname, refflat)

    End Sub

    ''' <summary>
    ''' Sorts a copy by gene, flags repeated gene names, keeps the first record of each gene,
    ''' replaces its exonLength by the largest among that gene's transcripts and its name by all
    ''' their names joined with commas. Gene A with NM_1 (900) and NM_2 (1200) becomes one record
    ''' with exonLength 1200 and name "NM_1,NM_2". With 0 or 1 record the input is returned as is.
    ''' </summary>
    Public Function refFlatNonRedundant(ByVal r As UCSCrefFlatFormat()) As UCSCrefFlatFormat()

        '以gene为对象，对所有的RNA转录本去除多异性，
        '获取最长片段的长度
        Dim i, j, k As Integer, imax As Integer
        imax = r.GetUpperBound(0)
        If imax <= 0 Then
            Return r
        End If
        '所需要的临时量
        Dim rSortedByGene() As UCSCrefFlatFormat = r.Clone
        Dim rSortedColl(imax) As String
        Dim rSortedNR() As Boolean = New Boolean(imax) {}
        Dim nimax As Integer
        For i = 0 To imax
            rSortedColl(i) = rSortedByGene(i).geneName
        Next
        '按geneNmae排序
        Array.Sort(rSortedColl, rSortedByGene)
        '第一次遍历refFlat，找出结果数组的长度，第二次则填入数组
        nimax = 0
        rSortedNR(0) = False
        For i = 1 To imax
            If rSortedColl(i) = rSortedColl(i - 1) Then
                rSortedNR(i) = True
            Else
                rSortedNR(i) = False
                nimax += 1
            End If
        Next
        Dim nr(nimax) As UCSCrefFlatFormat
        Dim nrColl(nimax) As String
        k = 0
        ' The kept record is the first in sorted order for each gene; every field other than
        ' exonLength and name comes from that one record.
        For i = 0 To imax
            If rSortedNR(i) = False Then
                nrColl(k) = rSortedColl(i)
                nr(k) = rSortedByGene(i)
                k += 1
            End If
        Next
        '已完成每个gene对应一行，接下来每个gene取最长的一条记录
        Dim as_r As ArrayList() = New ArrayList(nimax) {}
        Dim exonL As Integer, exonMax As Integer
        For i = 0 To nimax
            as_r(i) = New ArrayList()
        Next
        For i = 0 To imax
            k = Array.BinarySearch(nrColl, rSortedByGene(i).geneName)
            If k >= 0 Then
                as_r(k).Add(i)
            End If
        Next
        ' exonLength of the kept record becomes the maximum over its gene's transcripts, 0 if all
        ' are 0.
        For i = 0 To nimax
            exonMax = 0
            For j = 0 To as_r(i).Count - 1
                exonL = rSortedByGene(as_r(i)(j)).exonLength
                If exonMax < exonL Then
                    exonMax = exonL
                End If
            Next
            nr(i).exonLength = exonMax
        Next
        '接下来整合name
        Dim name As String = ""
        ' Names are joined in sorted-array order, separated by commas without spaces.
        For i = 0 To nimax
            name = ""
            For j = 0 To as_r(i).Count - 1
                If j > 0 Then name += ","
                name += rSortedByGene(as_r(i)(j)).name
            Next
            nr(i).name = name
        Next
        Return nr

    End Function

    ''' <summary>
    ''' Sums exonEnds(j) - exonStarts(j) for j below exonCount; exonCount 0 gives 0. rf is ByRef but
    ''' only read.
    ''' </summary>
    Public Function GetRefFlatExonLength(ByRef rf As UCSCrefFlatFormat) As Integer

        Dim j As Integer
        GetRefFlatExonLength = 0
        For j = 0 To rf.exonCount - 1
            GetRefFlatExonLength += rf.exonEnds(j) - rf.exonStarts(j)
        Next

    End Function

    ''' <summary>
    ''' One record per tab-separated line: name, product, mRNA and protein accessions, then four
    ''' numeric ids. The numeric accession is Val of the text from the fourth character: "NM_001234"
    ''' gives 1234. A last empty line is dropped as in refFlatRead.
    ''' </summary>
    Public Function refLinkRead(ByVal filename As String) As UCSCrefLinkStru()

        Dim s() As String = IO.File.ReadAllLines(filename)
        Dim i As Integer, imax As Integer
        Dim x() As String
        imax = s.GetUpperBound(0)
        If s(imax) = Nothing Then imax -= 1
        Dim reflink(imax) As UCSCrefLinkStru

        For i = 0 To imax
            x = s(i).Split(vbTab)

            reflink(i).name = x(0)
            'gene名
            reflink(i).product = x(1)

            reflink(i).mrnaAcc = x(2)
            reflink(i).mrnaAccInt = Val(Mid(x(2), 4))
            'mRNA accession number

            reflink(i).protAcc = x(3)
            reflink(i).protAccInt = Val(Mid(x(3), 4))

            reflink(i).geneID = Val(x(4))
            reflink(i).prodID = Val(x(5))
            reflink(i).locusLinkId = Val(x(6))
            reflink(i).omimId = Val(x(7))

        Next

        Return reflink

    End Function

    ''' <summary>
    ''' Parses tab columns 3, 5, 6, 7, 9 and 16 of each line. Each id is cut from its prefix up to,
    ''' but not including, the next ';' or the end of the field, and its number is Val of the text
    ''' after the prefix. With column 7 "XP_1;NP_000123;NP_9", RefSeqID is "NP_000123" and
    ''' RefSeqIDInt 123.
    ''' </summary>
    Public Function IPIxrefRead(ByVal filename As String) As IPIxrefStru()

        'IMPORTANT: 以#开头的行不解析，但仍然占用一个位置（空记录）

        Dim s() As String = IO.File.ReadAllLines(filename)
        Dim i As Integer, j As Integer, imax As Integer
        Dim p1, p2 As Integer
        Dim x() As String
        imax = s.GetUpperBound(0)
        If s(imax) = Nothing Then imax -= 1
        Dim ipixref(imax) As IPIxrefStru

        j = 0

        For i = 0 To imax
            If Not s(i).StartsWith("#") Then
                x = s(i).Split(vbTab)

                ipixref(j).IPIid = x(2)
                ' Drops the first five characters of the fifth column.
                ipixref(j).SwissProtID = Mid(x(4), 6)
                p1 = x(5).IndexOf("ENSP")
                If p1 >= 0 Then
                    p2 = x(5).IndexOf(";", p1)

                    If p2 > p1 Then
                        ' p1 is a 0-based index and Mid is 1-based, so Mid(..., p1 + 1, p2 - p1)
                        ' starts on the prefix and stops just before ';'.
                        ipixref(j).TrEMBLid = Mid(x(5), p1 + 1, p2 - p1)
                    Else
                        ipixref(j).TrEMBLid = Mid(x(5), p1 + 1)
                    End If
                    ' Val from the fifth character skips the four-letter prefix.
                    ipixref(j).TrEMBLidInt = Val(Mid(ipixref(j).TrEMBLid, 5))
                Else
                    ipixref(j).TrEMBLid = ""
                    ipixref(j).TrEMBLidInt = 0
                End If

                p1 = x(6).IndexOf("NP_")
                If p1 >= 0 Then
                    p2 = x(6).IndexOf(";", p1)

                    If p2 > p1 Then
                        ipixref(j).RefSeqID = Mid(x(6), p1 + 1, p2 - p1)
                    Else
                        ipixref(j).RefSeqID = Mid(x(6), p1 + 1)
                    End If
                    ipixref(j).RefSeqIDInt = Val(Mid(ipixref(j).RefSeqID, 4))
                Else
                    'NP is missing
                    ipixref(j).RefSeqID = ""
                    ipixref(j).RefSeqIDInt = 0
                End If

                p1 = x(8).IndexOf("HIT")
                If p1 >= 0 Then
                    p2 = x(8).IndexOf(";", p1)

                    If p2 > p1 Then
                        ipixref(j).HITid = Mid(x(8), p1 + 1, p2 - p1)
                    Else
                        ipixref(j).HITid = Mid(x(8), p1 + 1)
                    End If
                    ipixref(j).HITidInt = Val(Mid(ipixref(j).HITid, 4))
                Else
                    ipixref(j).HITid = ""
                    ipixref(j).HITidInt = 0
                End If

                p1 = x(15).IndexOf("GI:")
                If p1 >= 0 Then
                    p2 = x(15).IndexOf(";", p1)

                    If p2 > p1 Then
                        ' p1 + 4 starts after "GI:" and the length leaves out those three
                        ' characters: "GI:4501;GI:7" gives "4501".
                        ipixref(j).giID = Mid(x(15), p1 + 4, p2 - p1 - 3)
                    Else
                        ipixref(j).giID = Mid(x(15), p1 + 4)
                    End If
                    ipixref(j).giIDInt = Val(ipixref(j).giID)
                Else
                    ipixref(j).giID = ""
                    ipixref(j).giIDInt = 0
                End If
            End If
            ' j advances with i on every line, so the final ReDim keeps exactly one record per
            ' line.
            j += 1
        Next

        ReDim Preserve ipixref(j - 1)

        Return ipixref

    End Function

    ''' <summary>
    ''' Parses the feature table by column position: five leading blanks, the feature key in columns
    ''' 6 to 20 and content from column 22. A "gene" key opens record i, other keys longer than two
    ''' characters set geneType (and coordinates for CDS), and lines with a blank key are qualifiers
    ''' matched by prefix. Records fill slots 1 to i; slot 0 collects anything seen before the first
    ''' gene.
    ''' </summary>
    Public Function NCBIbacteriaAnnotationRead(ByVal fn As String) As NCBIbacteriaAnnotationStru()

        '用的是NCBI的细菌基因组GenBank文件（.gbk）

        Dim imax As Integer = 10000
        Dim i As Integer
        Dim fs As FileStream
        Dim sr As StreamReader
        Dim ridx As NCBIbacteriaAnnotationStru()
        Dim l As String, ltrim As String, geneIDquoted As String
        Dim content As String, p1 As Integer
        Dim se As StartEndComplimentStru

        fs = New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        ReDim ridx(imax)
        i = 0

        Do Until sr.EndOfStream
            l = sr.ReadLine
            'everything interested has to start with 5 blanks
            If l.Length > 10 AndAlso l.StartsWith("     ") Then
                ltrim = Mid(l, 6, 15).Trim
                content = Mid(l, 22).Trim
                If ltrim = "gene" Then
                    'a new gene is started
                    i += 1
                    ' The array grows before i can pass its bound: at i = 10000 it doubles to
                    ' 20,001 slots.
                    If i = imax Then
                        imax *= 2
                        ReDim Preserve ridx(imax)
                    End If

                    ' complement means reverse strand
                    se = ParseStartEndCompliment(content)
                    ridx(i).geneStart = se.Anfang
                    ridx(i).geneEnd = se.Ende
                    ridx(i).compliment = se.compliment

                ElseIf ltrim.Length > 2 Then
                    'new feature
                    ridx(i).geneType = ltrim
                    ' Only a CDS key updates CDSstart and CDSend; other features leave them as an
                    ' earlier CDS set them, or 0.
                    If ltrim.StartsWith("CDS") Then
                        se = ParseStartEndCompliment(content)
                        ridx(i).CDSstart = se.Anfang
                        ridx(i).CDSend = se.Ende
                    End If

                Else
                    'the content of different tag
                    If content.StartsWith("/gene=") Then ridx(i).geneName = GetQuoteContent(content)
                    If content.StartsWith("/locus_tag=") Then ridx(i).geneLocusTag = GetQuoteContent(content)
                    If content.StartsWith("/protein_id=") Then ridx(i).protein_ID = GetQuoteContent(content)
                    ' The id is the text after ':' minus its last character, the closing quote:
                    ' /db_xref="GeneID:947" gives "947".
                    If content.StartsWith("/db_xref=""GeneID:") Then
                        p1 = content.IndexOf(":")
                        geneIDquoted = Mid(content, p1 + 2)
                        ridx(i).geneID = Mid(geneIDquoted, 1, geneIDquoted.Length - 1)
                    End If
                    If content.StartsWith("/product=") Then
                        ridx(i).Product = GetQuoteContent(content)
                        ' Without a closing quote GetQuoteContent returned the text to the line
                        ' end; continuation lines are trimmed and added with one space until a
                        ' line ending in a quote, whose quote is cut off. /product="DNA followed
                        ' by a line polymerase" gives "DNA polymerase".
                        If Not content.EndsWith("""") Then
                            'product is written across the lines
                            Do While Not content.EndsWith("""")
                                content = sr.ReadLine.Trim 'remember to trim !!!
                                If content.EndsWith("""") Then
                                    'this line is the last line
                                    ridx(i).Product &= " " & Mid(content, 1, content.Length - 1)
                                    Exit Do
                                Else
                                    ridx(i).Product &= " " & content
                                End If
                            Loop
                        End If
                    End If
                    ' /note follows the same multi-line rule as /product.
                    If content.StartsWith("/note=") Then
                        ridx(i).Note = GetQuoteContent(content)
                        If Not content.EndsWith("""") Then
                            'note is written across the lines
                            Do While Not content.EndsWith("""")
                                content = sr.ReadLine.Trim 'remember to trim !!!
                                If content.EndsWith("""") Then
                                    'this line is the last line
                                    ridx(i).Note &= " " & Mid(content, 1, content.Length - 1)
                                    Exit Do
                                Else
                                    ridx(i).Note &= " " & content
                                End If
                            Loop
                        End If
                    End If
                End If

            End If
        Loop

        sr.Close()
        fs.Close()

        sr.Dispose()
        fs.Dispose()

        ' Trims the spare capacity: the result holds slot 0 plus records 1 to i.
        ReDim Preserve ridx(i)

        Return ridx
    End Function

    ''' <summary>
    ''' Strips a leading "complement(" (11 characters, hence Mid from 12) and reads the numbers on
    ''' both sides of '..' with Val, which stops at the first non-digit: "complement(100..250)"
    ''' gives 100, 250 and True. A location without '..' has no second element, so reading x(1)
    ''' raises an error.
    ''' </summary>
    Public Function ParseStartEndCompliment(ByRef s As String) As StartEndComplimentStru

        ParseStartEndCompliment.compliment = False
        Dim m As String, x() As String
        If s.StartsWith("complement(") Then
            'complement; delete it
            ParseStartEndCompliment.compliment = True
            m = Mid(s, 12)
        Else
            m = s
        End If

        'complement(1385217..1386464)
        'or:
        '1385217..1386464
        x = Split(m, "..")
        ParseStartEndCompliment.Anfang = Val(x(0))
        ParseStartEndCompliment.Ende = Val(x(1))

    End Function

    ''' <summary>
    ''' Takes the first double quote from the left and the last one from the right: /gene="dnaA"
    ''' gives dnaA, and /note="a "b" c" gives a "b" c. Characters outside ASCII come back as '?'.
    ''' </summary>
    Public Function GetQuoteContent(ByRef s As String) As String

        'content without the quote
        'results can be empty string if ""
        'if there is no closing quote, the content runs to the end of the line.

        Dim asc() As Byte = Text.Encoding.ASCII.GetBytes(s)
        Dim i As Integer, imax As Integer
        Dim quoteBegin As Integer, quoteEnd As Integer
        Dim found As Boolean
        imax = asc.GetUpperBound(0)
        found = False
        For i = 0 To imax
            If asc(i) = Strings.Asc("""") Then
                quoteBegin = i
                found = True
                Exit For
            End If
        Next

        If Not found Then
            Return ""
        End If

        ' A quote as the very last character leaves nothing to return.
        If quoteBegin = imax Then
            'the quote is the last char in the line
            Return ""
        End If

        found = False

        ' The backward search stops above quoteBegin, so the opening quote is never taken as the
        ' closing one.
        For i = imax To quoteBegin + 1 Step -1
            If asc(i) = Strings.Asc("""") Then
                quoteEnd = i
                found = True
                Exit For
            End If
        Next

        If Not found Then
            quoteEnd = imax + 1
        End If

        If quoteEnd - quoteBegin = 1 Then
            Return ""
        End If

        Return Encoding.ASCII.GetString(asc, quoteBegin + 1, quoteEnd - quoteBegin - 1)

    End Function

    ''' <summary>
    ''' Steps run in a fixed order: fixed crop, quality cut, mode-specific trimming, minimum length,
    ''' optional maximum length. On rejection FASTAname and FASTAseq are empty and FASTQquality
    ''' stays Nothing, which the caller tests before using the record.
    ''' </summary>
    Public Function PrefilterOneRead(ByRef sr As StreamReader, ByVal CropFirst As Integer, ByVal minLen As Integer, _
                                    ByVal maxLen As Integer, ByVal maxLenToggle As Boolean, _
                                    ByVal mode As Integer, ByRef AdapterBytes() As Byte, _
                                     ByVal PhredBase As Byte, ByVal minQual As Byte, ByVal QualityCtrl As Boolean) As FASTAstru

        PrefilterOneRead.FASTAname = ""
        PrefilterOneRead.FASTAseq = ""

        '如果有一次没符合条件就返回空值，如所有都符合条件，函数正常到最后一条指令返回正常的值。

        '首先把此条reads读出到FASTAstru记录结构。分离name, seq, qual三个部分，后两者还要制作一个大写的seq
        'sr必须是流对象StreamReader类型，使用此程序之前需要把fs初始化，之后循环地调用

        Dim s1 As FASTAstru = ReadOneFASTQ(sr)
        Dim seq As String = s1.FASTAseq
        Dim qual As String = s1.FASTQquality
        Dim L As Integer = seq.Length
        Dim i, k As Integer
        Dim seqUB() As Byte = Text.Encoding.ASCII.GetBytes(seq.ToUpper)
        Dim qualB() As Byte = Text.Encoding.ASCII.GetBytes(qual)
        ' Adapter length; an empty array gives 0.
        Dim AdapterLen As Integer = AdapterBytes.GetUpperBound(0) + 1

        ' Turns the Phred threshold into a character code: PhredBase 33 and minQual 20 make 53, so
        ' quality characters below '5' end the read.
        minQual += PhredBase
        'phred value of minimum quality control

        'step 1: fixed-region trim
        If CropFirst > 0 Then
            ' Reads shorter than CropFirst + minLen are rejected before anything else: CropFirst 5
            ' and minLen 20 reject a 24-base read.
            If L < CropFirst + minLen Then
                'way-too-short reads, just after fixed-length trimming but before adapter trimming.
                Return PrefilterOneRead
            End If
            seq = Mid(seq, CropFirst + 1)
            qual = Mid(qual, CropFirst + 1)
            seqUB = Text.Encoding.ASCII.GetBytes(seq.ToUpper)
            qualB = Text.Encoding.ASCII.GetBytes(qual)
            L = seq.Length
        End If

        'step 2: quality control
        'should done prior to adapter trimming
        If QualityCtrl Then
            ' The For counter stops at the first position below the threshold, or at L when every
            ' position passes, so i is the number of bases kept.
            For i = 0 To L - 1
                'cut at the first position below the minimum quality
                If qualB(i) >= minQual Then Continue For
                Exit For
            Next
            If i < minLen Then
                'too short after quality trimming
                Return PrefilterOneRead
            End If
            ' The kept bases come from seqUB, the uppercased copy, so after this step seq is
            ' uppercase; without QualityCtrl it keeps its original case.
            seq = Text.Encoding.ASCII.GetString(seqUB, 0, i)
            seqUB = Text.Encoding.ASCII.GetBytes(seq)
            qual = Text.Encoding.ASCII.GetString(qualB, 0, i)
            qualB = Text.Encoding.ASCII.GetBytes(qual)
            L = seq.Length
        End If

        'step 3: adapter trimming
        'Mode 1: shot gun sequencing. Search for adapter in complete read.
        'Mode 2: PAS sequencing, polyA, trim the trailing A's
        'Mode 3: degradome seq., trim off polyT in the front
        'Mode 4: no trimming
        Select Case mode
            Case 1
                ' Tries ever shorter adapter prefixes at the read's end, from ZMath.Less(L - 1,
                ' AdapterLen) down to 1; the first, longest, match removes i characters and leaves
                ' the Select, so the whole-adapter search below runs only when no end match
                ' exists. Adapter AGATC and a read ending in AGA remove 3 characters.
                For i = ZMath.Less(L - 1, AdapterLen) To 1 Step -1

                    If seq.EndsWith(Text.Encoding.ASCII.GetString(AdapterBytes, 0, i)) Then
                        seq = VBLeft(seq, L - i)
                        qual = VBLeft(qual, L - i)
                        Exit Select
                    End If
                Next
                ' Otherwise, for reads longer than the adapter, the first full occurrence anywhere
                ' cuts the read at its start.
                If L > AdapterLen Then
                    k = seq.IndexOf(Text.Encoding.ASCII.GetString(AdapterBytes))
                    If k >= 0 Then
                        seq = VBLeft(seq, k)
                        qual = VBLeft(qual, k)
                    End If
                End If
            Case 2
                ' Walks back over trailing A's in the uppercased copy, so 'a' counts too; i stops
                ' on the last non-A and i + 1 bases stay: CGTAAAA keeps 3. An all-A read ends with
                ' i = -1 and keeps nothing.
                For i = L - 1 To 0 Step -1
                    If seqUB(i) = Asc("A") Then
                        Continue For
                    Else
                        Exit For
                    End If
                Next
                seq = VBLeft(seq, i + 1)
                qual = VBLeft(qual, i + 1)

            Case 3
                ' Walks forward over leading T's; i is the first non-T and Mid keeps from there:
                ' TTTGCA becomes GCA, and an all-T read becomes empty.
                For i = 0 To L - 1
                    If seqUB(i) = Asc("T") Then
                        Continue For
                    Else
                        Exit For
                    End If
                Next
                seq = Mid(seq, i + 1)
                qual = Mid(qual, i + 1)

            Case 4

        End Select

        L = seq.Length

        ' Exit Function returns the empty name and sequence set at the start, marking the read as
        ' rejected.
        If L < minLen Then
            'way-too-short reads, already after the adapter-check
            Exit Function
        End If

        ' Reads longer than maxLen are cut to it instead of being rejected.
        If maxLenToggle Then
            If L > maxLen Then
                seq = Mid(seq, 1, maxLen)
                qual = Mid(qual, 1, maxLen)
                L = maxLen
            End If
        End If

        PrefilterOneRead.FASTAname = s1.FASTAname
        PrefilterOneRead.FASTAseq = seq
        PrefilterOneRead.FASTQquality = qual

    End Function

    ''' <summary>
    ''' Builds one record per run of consecutive lines sharing a transcript_id: the first line of a
    ''' run supplies every field and later lines can only add protein_id. Attributes in column 9 are
    ''' split on ';', each key is the text before its first space and each value the quoted text.
    ''' Lines without transcript_id have it empty, so consecutive gene-level lines also merge into
    ''' one record.
    ''' </summary>
    Public Function ReadGTF_transcript(ByVal fn As String) As GTFStru()

        Dim fs As New FileStream(fn, FileMode.Open)
        Dim sr As New StreamReader(fs)
        Dim s As String, l() As String, r() As String
        Dim tag(100) As String
        Dim gene_id As String, transcript_id As String, gene_name As String
        Dim gene_biotype As String, protein_id As String
        Dim p As Integer, i As Integer, imax As Integer = 100000
        Dim gtf(imax) As GTFStru
        i = 0
        Dim j As Integer, f As Boolean
        While Not sr.EndOfStream
            s = sr.ReadLine
            ' Comment lines and lines shorter than 10 characters are skipped.
            If s.StartsWith("#") Or s.Length < 10 Then Continue While
            ' Lines with fewer than nine tab fields throw here and are skipped, so the split below
            ' always has column 9.
            Try
                l = s.Split(vbTab)
                r = l(8).Split(";")
            Catch ex As Exception
                Continue While
            End Try

            l = s.Split(vbTab)
            r = l(8).Split(";")
            ' Clears only the tag slots this line will use; tag has 101 slots.
            Array.Clear(tag, 0, r.GetUpperBound(0) + 1)
            For j = 0 To r.GetUpperBound(0)
                r(j) = r(j).Trim
                ' The key is the text before the first space: gene_name "TP53" yields tag
                ' gene_name and value TP53 through GetQuoteContent. A part without a space gets an
                ' empty tag and is ignored.
                p = r(j).IndexOf(" ")
                If p > 0 Then
                    tag(j) = r(j).Substring(0, p)
                Else
                    tag(j) = ""
                End If
            Next

            gene_id = ""
            transcript_id = ""
            gene_name = ""
            gene_biotype = ""
            protein_id = ""
            f = False
            For j = 0 To r.GetUpperBound(0)
                If tag(j) = "gene_id" Then
                    gene_id = GetQuoteContent(r(j))
                ElseIf tag(j) = "transcript_id" Then
                    transcript_id = GetQuoteContent(r(j))
                ElseIf tag(j) = "gene_name" Then
                    gene_name = GetQuoteContent(r(j))
                ElseIf tag(j) = "gene_biotype" Then
                    gene_biotype = GetQuoteContent(r(j))
                ElseIf tag(j) = "protein_id" Then
                    protein_id = GetQuoteContent(r(j))
                    f = True
                End If
130:
            Next

            ' Same transcript as the previous record: only a protein_id is carried over, so a
            ' later CDS line fills it in.
            If i > 0 AndAlso transcript_id = gtf(i - 1).transcript_id Then
                If f Then
                    gtf(i - 1).protein_id = protein_id
                End If
            Else
140:
                gtf(i).gene_id = gene_id
                gtf(i).transcript_id = transcript_id
                gtf(i).gene_name = gene_name
                gtf(i).gene_biotype = gene_biotype
                gtf(i).type = l(1)
                If f Then
                    gtf(i).protein_id = protein_id
                End If
                gtf(i).chromosome = l(0)
                gtf(i).strand = l(6)

                ' i counts the records filled; at 100,000 the array doubles so slot i exists for
                ' the next record.
                i += 1
                If i >= imax Then
                    imax *= 2
                    ReDim Preserve gtf(imax)
                End If
            End If

        End While

        sr.Close()
        fs.Close()

        ' i - 1 is the last filled slot; with no records the result is an empty array.
        i -= 1
        ReDim Preserve gtf(i)

        Return gtf

    End Function

    ''' <summary>
    ''' Expects ten tab fields on every line and no header: name, position, original base, four
    ''' counts, mutant base, flag and p-value.
    ''' </summary>
    Public Function ReadMutationList(ByVal fn As String) As MutationStru()

        Dim s() As String = IO.File.ReadAllLines(fn)
        Dim i As Integer, j As Integer, imax As Integer
        Dim n() As Integer
        Dim x() As String
        imax = s.GetUpperBound(0)
        Dim msstru(imax) As MutationStru

        For i = 0 To imax
            x = s(i).Split(vbTab)
            msstru(i).name = x(0)
            msstru(i).pos = Val(x(1))
            msstru(i).ori_nt = x(2)

            ' A new array for each record; reusing one would leave every record pointing at the
            ' last line's counts.
            ReDim n(3)
            For j = 0 To 3
                n(j) = Val(x(3 + j))
            Next
            msstru(i).count = n
            msstru(i).mut_nt = x(7)
            msstru(i).flag = Val(x(8))
            msstru(i).p_value = Val(x(9))
        Next

        Return msstru

    End Function

    ''' <summary>
    ''' Reads tab fields 1, 2, 3, 5 and 6 of every line, skipping field 4; the position must be an
    ''' integer, so a header line stops the read with an exception. The array doubles from 10,001
    ''' slots and is trimmed to the records read.
    ''' </summary>
    Public Function simpleSNPread(ByVal fn As String) As simpleSNPstru()

        'read simple SNP file, supposed to be the tsv version of dbSNP.
        'putting the simple SNP information into the array

        Dim i As Integer, j As Integer = 10000
        Dim rs() As simpleSNPstru = New simpleSNPstru(j) {}
        Dim l() As String
        Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As New StreamReader(fs)
        i = 0

        Do While Not sr.EndOfStream
            l = sr.ReadLine.Split(vbTab)
            rs(i).rs = l(0)
            rs(i).alleles = l(1)
            'T/A
            rs(i).ClinSig = l(2)
            rs(i).chr = l(4)
            'chr1
            rs(i).pos = CInt(l(5))
            i += 1
            If i > j Then
                j *= 2
                ReDim Preserve rs(j)
            End If

        Loop

        sr.Close()
        fs.Close()
        ReDim Preserve rs(i - 1)
        Return rs

    End Function

    ''' <summary>
    ''' One record per line with six leading tab fields; later fields are ignored and there is no
    ''' header handling.
    ''' </summary>
    Public Function BacteriaCDSread(ByVal fn As String) As BacteriaCDSstru()

        Dim s() As String = IO.File.ReadAllLines(fn)
        Dim i As Integer, j As Integer, imax As Integer
        Dim x(), y() As String
        Dim n As Integer
        imax = s.GetUpperBound(0)
        Dim CDS(imax) As BacteriaCDSstru

        For i = 0 To imax
            x = s(i).Split(vbTab)
            CDS(i).gene = x(0)
            CDS(i).product = x(1)
            CDS(i).codon_start = Val(x(2))

            y = x(3).Split(",")
            n = y.GetUpperBound(0)
            ReDim CDS(i).indices(n)

            For j = 0 To n
                CDS(i).indices(j) = Val(y(j))
            Next

            CDS(i).protein_ID = x(4)
            CDS(i).db_xref = x(5)

            '其它列略过

        Next

        Return CDS

    End Function


    ''' <summary>
    ''' Uppercases first, so "acg-tN" keeps only the A, C, G, T, U characters and gives "ACGT".
    ''' </summary>
    Public Function MakeItRAW_DNA(ByVal t As String) As String

        t = t.ToUpper

        Return MakeItRAW_KeepOnly(t, "ATGCU")

    End Function

    ''' <summary>
    ''' Two passes, counting the letters and then copying them, so the result array is allocated
    ''' once; with no letters the result is an empty string.
    ''' </summary>
    Public Function MakeItRAW_letter(ByVal t As String) As String

        'what it remains: only letters (either upper or lower case)

        Dim length As Integer = t.Length
        Dim i, k As Integer
        Dim d() As Byte
        k = 0
        For i = 0 To t.Length - 1
            If Char.IsLetter(t(i)) Then k += 1
        Next

        ReDim d(k - 1)
        k = -1

        For i = 0 To t.Length - 1
            If Char.IsLetter(t(i)) Then
                k += 1
                d(k) = Asc(t(i))
            End If
        Next

        Return Encoding.ASCII.GetString(d)

    End Function

    ''' <summary>
    ''' Same two-pass copy as MakeItRAW_letter with a case-sensitive allowlist: a character is kept
    ''' only if Allowlist contains it.
    ''' </summary>
    Public Function MakeItRAW_KeepOnly(ByVal t As String, ByVal Allowlist As String) As String

        Dim i, k As Integer
        Dim d() As Byte
        k = 0
        For i = 0 To t.Length - 1
            If Allowlist.Contains(t(i)) Then k += 1
        Next

        ReDim d(k - 1)
        k = -1

        For i = 0 To t.Length - 1
            If Allowlist.Contains(t(i)) Then
                k += 1
                d(k) = Asc(t(i))
            End If
        Next

        Return Encoding.ASCII.GetString(d)

    End Function

    ''' <summary>
    ''' "atg" gives "AUG".
    ''' </summary>
    Public Function DNA2RNA(ByVal dna As String) As String

        '全部转成大写，然后T更换U
        Return dna.ToUpper.Replace("T", "U")

    End Function

    Public Function RNA2DNA(ByVal rna As String) As String
        '全部转成大写，然后U更换T
        Return rna.ToUpper.Replace("U", "T")
    End Function

    ''' <summary>
    ''' Uppercase only: 't' returns -1 here, unlike the numeric overloads.
    ''' </summary>
    Public Function nt2ID(ByRef n As Char) As Integer

        '把nt转换为0-3, X则返回-1
        Select Case n
            Case "T"c, "U"c : Return 0
            Case "C"c : Return 1
            Case "A"c : Return 2
            Case "G"c : Return 3
            Case Else : Return -1
        End Select

    End Function

    ''' <summary>
    ''' Takes an ASCII code and accepts both cases.
    ''' </summary>
    Public Function nt2ID(ByRef n As Integer) As Integer

        '数字+ascii码转换为0-3, X则返回-1
        Select Case n
            Case 84, 85, 116, 117 : Return 0 'TtUu
            Case 67, 99 : Return 1
            Case 65, 97 : Return 2
            Case 71, 103 : Return 3
            Case Else : Return -1
        End Select

    End Function

    Public Function nt2ID(ByRef n As Byte) As Integer

        '数字+ascii码转换为0-3, X则返回-1
        Select Case n
            Case 84, 85, 116, 117 : Return 0 'TtUu
            Case 67, 99 : Return 1
            Case 65, 97 : Return 2
            Case 71, 103 : Return 3
            Case Else : Return -1
        End Select
    End Function

    ''' <summary>
    ''' For longer strings the whole text is read as a base-4 number, first letter most significant,
    ''' with unknown letters as 0: "CA" gives 1×4 + 2 = 6.
    ''' </summary>
    Public Function nt2ID(ByRef n As String) As Integer

        'n必须是长度为0或1的字符串
        If n.Length = 0 Then Return 0

        Dim d() As Byte = Encoding.ASCII.GetBytes(n)
        Dim imax As Integer = n.Length - 1
        Dim p As Integer = 0
        Dim i, v As Integer

        For i = 0 To imax
            Select Case d(i)
                Case 84, 116, 85, 117 : v = 0     'TtUu
                Case 67, 99 : v = 1
                Case 65, 97 : v = 2
                Case 71, 103 : v = 3
                Case Else : v = 0
            End Select
            p += v * 4 ^ (imax - i)
        Next
        Return p

    End Function

    ''' <summary>
    ''' Inverse of nt2ID; any value outside 0 to 3 gives N.
    ''' </summary>
    Public Function ID2ntByte(ByRef n As Integer) As Byte

        Select Case n
            Case 0 : Return Asc("T")
            Case 1 : Return Asc("C")
            Case 2 : Return Asc("A")
            Case 3 : Return Asc("G")
            Case Else : Return Asc("N")
        End Select

    End Function

    Public Function ID2ntChar(ByRef n As Integer) As Char

        Select Case n
            Case 0 : Return "T"
            Case 1 : Return "C"
            Case 2 : Return "A"
            Case 3 : Return "G"
            Case Else : Return "N"
        End Select

    End Function

    ''' <summary>
    ''' Reads three letters as base-4 digits with T/U=0, C=1, A=2, G=3: "AUG" gives 2×16 + 0×4 + 3 =
    ''' 35. A letter outside these counts as 0. Because c is ByRef, the caller's variable is
    ''' replaced by its uppercase form.
    ''' </summary>
    Public Function Codon2ID(ByRef c As String) As Integer
        '把碱基字母组成的codon，转换成0-63. 长度不够3的返回0

        If c.Length < 3 Then Return 0
        Dim n(3) As Integer
        Dim i As Integer
        c = c.ToUpper
        For i = 0 To 2
            Select Case c(i)
                Case "T"c, "U"c : n(i) = 0
                Case "C"c : n(i) = 1
                Case "A"c : n(i) = 2
                Case "G"c : n(i) = 3
            End Select
        Next
        Return n(0) * 16 + n(1) * 4 + n(2)

    End Function

    ''' <summary>
    ''' Needs BioinfoStartUp to have filled codonID_letter; IDs outside 0 to 63 give "xxx".
    ''' </summary>
    Public Function ID2Codon(ByRef d As Integer) As String

        If d < 0 Or d > 63 Then Return "xxx"
        Return codonID_letter(d)

    End Function

    ''' <summary>
    ''' Reads bases in groups of three and looks each codon's ID up in the 64-letter table, where
    ''' '-' marks a stop: "ATGTAA" gives "M-" (ATG is 35, TAA is 10). Trailing bases that do not
    ''' fill a codon are ignored; r is indexed 1 to 3 by the position within the codon.
    ''' </summary>
    Public Function Translate(ByVal dna As String) As String

        Dim i As Integer
        Dim r(3) As Short
        Dim ini As String = "FFLLSSSSYY--CC-WLLLLPPPPHHQQRRRRIIIMTTTTNNKKSSRRVVVVAAAADDEEGGGG"
        Dim j As Short = 0
        Dim _translate As String = ""
        'The dictionary that rules the codon-name --> amino acid translation.

        For i = 0 To dna.Length - 1
            j += 1

            Select Case LCase(dna(i))
                Case "t"c, "u"c : r(j) = 0
                Case "c"c : r(j) = 1
                Case "a"c : r(j) = 2
                Case "g"c : r(j) = 3
            End Select

            If j = 3 Then
                _translate &= ini(r(1) * 16 + r(2) * 4 + r(3))
                j = 0
            End If

            Continue For

        Next

        Return _translate

    End Function

    ''' <summary>
    ''' Needs BioinfoStartUp for its table: "AACG" gives "CGTT", and other characters pass through
    ''' unchanged.
    ''' </summary>
    Public Function ReverseCompliment(ByRef dna As String) As String

        'RevCom nur A,C,G,T, U

        Dim b() As Byte = Encoding.ASCII.GetBytes(dna)
        Return Encoding.ASCII.GetString(ReverseCompliment(b))

    End Function

    ''' <summary>
    ''' Writes the complement of dna(i) into the mirrored slot n - i, so reversing and complementing
    ''' take one pass.
    ''' </summary>
    Public Function ReverseCompliment(ByRef dna() As Byte) As Byte()

        'RevCom nur A,C,G,T
        Dim n, i As Integer
        n = dna.GetUpperBound(0)
        Dim b(n) As Byte

        For i = n To 0 Step -1
            b(n - i) = ReverseComplementIndex(dna(i))
        Next

        Return b

    End Function

    ''' <summary>
    ''' Reverse complement of dna(start) to dna(start + length - 1) only: dna "GATTC", start 1,
    ''' length 3 takes "ATT" and returns "AAT".
    ''' </summary>
    Public Function ReverseCompliment(ByRef dna() As Byte, ByRef start As Integer, ByRef length As Integer) As Byte()

        Dim t() As Byte
        Dim i As Integer
        ReDim t(length - 1)

        For i = length To 1 Step -1
            t(i - 1) = ReverseComplementIndex(dna(start + length - i))
        Next

        Return t

    End Function

    ''' <summary>
    ''' Same as the overload above but writes into target(0) to target(length - 1), which the caller
    ''' provides with at least length slots.
    ''' </summary>
    Public Sub ReverseCompliment(ByRef dna() As Byte, ByRef target() As Byte, ByRef start As Integer, ByRef length As Integer)

        Dim i As Integer

        For i = length To 1 Step -1
            target(i - 1) = ReverseComplementIndex(dna(start + length - i))
        Next

    End Sub

    ''' <summary>
    ''' Swaps the two ends inward while complementing both, so no second array is needed: "ACG"
    ''' becomes "CGT".
    ''' </summary>
    Public Sub ReverseComplimentInPlace(ByRef dna() As Byte)

        'in Place processing

        Dim nmax, i As Integer, il As Integer

        Dim b1, b2 As Byte

        nmax = dna.GetUpperBound(0)

        ' Runs for half the length rounded down; the middle byte of an odd length is handled after
        ' the loop.
        For i = 0 To Math.Floor((nmax + 1) / 2) - 1
            il = nmax - i

            b1 = ReverseComplementIndex(dna(i))
            b2 = ReverseComplementIndex(dna(il))
            dna(i) = b2
            dna(il) = b1

        Next

        If (nmax + 1) Mod 2 = 1 Then
            'odd length: the center letter is complemented in place
            dna(nmax / 2) = ReverseComplementIndex(dna(nmax / 2))
        End If

    End Sub

    ''' <summary>
    ''' Cuts from position 0 into Int(length / 3) whole codons and ignores leftover bases: "ATGCC"
    ''' gives one ID, 35.
    ''' </summary>
    Public Function Seq2Codons(ByVal dna As String) As Integer()

        '把DNA序列转换成ID，放到一组Integer当中

        dna = dna.ToUpper
        Dim l As Integer = Int(dna.Length / 3)
        Dim i, j As Integer
        Dim s As String
        Dim d(l - 1) As Integer

        For i = 0 To l - 1
            s = ""
            For j = i * 3 To (i * 3) + 2
                s &= dna(j)
            Next
            d(i) = Codon2ID(s)
        Next

        Return d

    End Function

    ''' <summary>
    ''' A 64-slot count of the codon IDs Seq2Codons returns for the whole sequence.
    ''' </summary>
    Function CodonUsage(ByVal dna As String) As Integer()

        '获取一段核酸的codon usage
        Dim d(63) As Integer
        Dim codons() As Integer = Seq2Codons(dna)
        Dim i As Integer

        For i = 0 To codons.GetUpperBound(0)
            d(codons(i)) += 1
        Next

        Return d

    End Function

    ''' <summary>
    ''' With 30 for TTT and 10 for TTC, both F, they get 0.75 and 0.25. The three stop codons form
    ''' one '-' group, and a group whose counts are all 0 gives NaN.
    ''' </summary>
    Public Function RSCUfromCodonUsage(ByVal cu() As Single) As Single()

        'returns the RSCU vector based on the codon usage given by cu:
        'each codon usage is divided by the sum of its synonymous group, according to the genetic code
        '"FFLLSSSSYY--CC-WLLLLPPPPHHQQRRRRIIIMTTTTNNKKSSRRVVVVAAAADDEEGGGG".

        Dim ini As String = "FFLLSSSSYY--CC-WLLLLPPPPHHQQRRRRIIIMTTTTNNKKSSRRVVVVAAAADDEEGGGG"
        Dim i, j As Integer, s As Single
        Dim d(63) As Single

        For i = 0 To 63
            With ini(i)
                s = 0
                For j = 0 To 63
                    If ini(j) = ini(i) Then s += cu(j)
                Next

            End With

            d(i) = cu(i) / s
        Next

        Return d

    End Function

    ''' <summary>
    ''' Only uppercase N ends the sequence; a sequence that starts with N, or is empty, gives "":
    ''' "ACGNTT" gives "ACG".
    ''' </summary>
    Function TrimTillN(ByVal seq As String) As String

        Dim p As Integer
        If seq.Length > 0 Then
            p = seq.IndexOf("N")
            If p > 0 Then
                Return Left(seq, p)
            ElseIf p < 0 Then
                'no N, the entire sequence as TrimmedSeq
                Return seq
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function

    '比对函数

    Public Structure AlignmentResultStru
        Dim seq1 As String
        Dim seq2 As String
        Dim qual1 As String
        Dim qual2 As String
        ''' <summary>
        ''' Marker row printed under seq1 and seq2; which characters it uses depends on the function
        ''' that fills it.
        ''' </summary>
        Dim aligns As String
        Dim match As Integer
        Dim mismatch As Integer
        Dim gap As Integer
        Dim score As Double
        Dim alignLength As Integer
    End Structure

    ''' <summary>
    ''' Mismatches are counted case-insensitively and ties keep the earliest offset. seq1 "GGACGT"
    ''' and seq2 "ACG" give offset 2, seq2 "  ACG", aligns "  |||", match 3 and score 3 / 3 = 1.
    ''' </summary>
    Public Function FastPairwiseAlignment(ByVal seq1 As String, ByVal seq2 As String) As AlignmentResultStru

        'alignment without gaps: the shorter sequence is slid along the longer one,
        'the position with the fewest mismatches is taken.
        Dim i, j, d, s, iBest, f As Integer, bestMismatch, maxOffset As Integer, swapped As Boolean = False

        Dim c As String

        d = seq1.Length
        f = seq2.Length
        ' The inputs are swapped so seq1 is the longer; the swap is undone at the end.
        If d < f Then
            swapped = True
            c = seq1
            seq1 = seq2
            seq2 = c
            d = seq1.Length
            f = seq2.Length
        End If

        ' bestMismatch starts at the longer length, which no mismatch count can exceed. With
        ' equal-length inputs that mismatch everywhere, iBest stays 0.
        bestMismatch = d
        ' Offsets run from 0 to the length difference, so the shorter sequence never hangs over
        ' either end.
        maxOffset = d - f

        For i = 0 To maxOffset
            s = 0
            For j = 0 To f - 1
                If UCase(seq1(i + j)) <> UCase(seq2(j)) Then s += 1
            Next
            If s < bestMismatch Then
                bestMismatch = s
                iBest = i
            End If
        Next
        FastPairwiseAlignment.seq1 = seq1

        c = ""
        ' iBest spaces shift the shorter sequence and the marker row to the chosen offset.
        If iBest > 0 Then
            For i = 0 To iBest - 1
                c &= " "
            Next
        End If
        FastPairwiseAlignment.seq2 = c & seq2
        FastPairwiseAlignment.aligns = c
        FastPairwiseAlignment.match = 0
        FastPairwiseAlignment.mismatch = 0
        For i = 0 To f - 1
            If UCase(seq1(i + iBest)) = UCase(seq2(i)) Then
                FastPairwiseAlignment.match += 1
                FastPairwiseAlignment.aligns &= "|"
            Else
                FastPairwiseAlignment.mismatch += 1
                FastPairwiseAlignment.aligns &= " "
            End If
        Next
        FastPairwiseAlignment.gap = 0
        ' The score is the matched fraction of the shorter sequence.
        FastPairwiseAlignment.score = FastPairwiseAlignment.match / f

        ' After swapping back, each field belongs to the caller's argument of the same name, with
        ' the padding on whichever was shorter.
        If swapped Then
            c = FastPairwiseAlignment.seq1
            FastPairwiseAlignment.seq1 = FastPairwiseAlignment.seq2
            FastPairwiseAlignment.seq2 = c
        End If

    End Function

    ''' <summary>
    ''' seq1 must not be longer than seq2. The first offset with the most matches wins, and the
    ''' score is 2 × matches - mismatches: seq1 "ACG" over seq2 "TACGA" picks offset 1 with 3
    ''' matches and score 6. Unless SimpleMode, seq1 is shown at that offset over seq2, with '|' for
    ''' equal bytes, '!' where X took part, '.' for a mismatch and spaces outside.
    ''' </summary>
    Public Function FastPairwiseAlignment2(ByVal seq1 As Byte(), ByVal seq2 As Byte(), _
                                           Optional ByVal SimpleMode As Boolean = False) As AlignmentResultStru

        'gapless alignment of seq1 along seq2; 'X' matches everything.
        Const sch As Integer = 88, snp As Integer = 46, smt As Integer = 124, sgp As Integer = 32
        Dim d, f As Integer
        Dim l1, l2(), l3() As Integer, max3p As Integer
        Dim r As AlignmentResultStru
        Dim imax As Integer = seq1.GetUpperBound(0)
        Dim jmax As Integer = seq2.GetUpperBound(0)

        ReDim l2(jmax - imax)
        ReDim l3(jmax - imax)

        For d = 0 To jmax - imax
            l2(d) = 0
            l3(d) = 0

            For f = 0 To imax
                If seq1(f) = seq2(f + d) Then
                    l3(d) += 1
                ElseIf seq1(f) = sch Or seq2(f + d) = sch Then
                    l3(d) += 1
                Else
                    l2(d) += 1
                End If
            Next
        Next

        ' l1 starts at -1 so offset 0 is taken even when no position matches.
        l1 = -1
        For d = 0 To jmax - imax
            If l1 < l3(d) Then
                l1 = l3(d)
                max3p = d
            End If
        Next

        Dim s1() As Byte = New Byte(jmax) {}
        Dim s2() As Byte = New Byte(jmax) {}

        If Not SimpleMode Then

            If max3p > 0 Then
                For d = 0 To max3p - 1
                    s1(d) = sgp
                    s2(d) = sgp
                Next
            End If
            ' The trailing fill starts at seq1's last column, max3p + imax, which the loop below
            ' then overwrites, so this fill must run first.
            If jmax > max3p + imax - 1 Then
                For d = max3p + imax To jmax
                    s1(d) = sgp
                    s2(d) = sgp
                Next

            End If

            For d = 0 To imax
                f = max3p + d

                s1(f) = seq1(d)
                If seq1(d) = seq2(f) Then
                    s2(f) = smt
                ElseIf seq1(d) = sch Or seq2(f) = sch Then
                    s2(f) = 33
                Else
                    s2(f) = snp
                End If
            Next

            r.seq1 = Encoding.ASCII.GetString(s1)
            r.seq2 = Encoding.ASCII.GetString(seq2)
            r.aligns = Encoding.ASCII.GetString(s2)
        End If

        ' Counts and score are set in SimpleMode too; only the strings are skipped.
        r.gap = 0
        r.match = l3(max3p)
        r.mismatch = l2(max3p)
        r.score = l3(max3p) * 2 - l2(max3p)

        Return r

    End Function

    ''' <summary>
    ''' Compares byte by byte over the shorter length only, so extra length is not a mismatch, and
    ''' case matters: "ACGT" and "AGGA" with mmMax 1 return 2 at the fourth position.
    ''' </summary>
    Public Function DirectMMcount(ByRef s1 As String, ByRef s2 As String, ByRef mmMax As Integer) As Integer
        'returns the number of mismatches. As soon as the count exceeds mmMax, the function returns immediately.
        Dim i, LminD As Integer, mm As Integer
        Dim l1 As Integer = s1.Length
        Dim l2 As Integer = s2.Length
        If l1 < l2 Then
            LminD = l1
        Else
            LminD = l2
        End If

        Dim c1() As Byte = Encoding.ASCII.GetBytes(s1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(s2)

        mm = 0
        For i = 0 To LminD - 1

            If c1(i) <> c2(i) Then
                mm += 1
                If mm > mmMax Then
                    Return mm
                End If
            End If

        Next

        Return mm

    End Function

    ''' <summary>
    ''' Local alignment along diagonals only: each cell adds 2 to its upper-left neighbour for equal
    ''' letters or an X, otherwise subtracts 2 and floors at 0, so no gaps occur. The first highest
    ''' cell in row order ends the alignment. seq1 "GACG" and seq2 "ACGT" peak with 6 at (4, 3),
    ''' giving ACG over ACG, match 3, is1 = 1 and is2 = 0. At least one cell must score above zero,
    ''' since m and n are only set then.
    ''' </summary>
    Public Function FastPairwiseAlignment_FASTQ_FASTA(ByVal seq1 As String, ByVal qual1 As String, ByVal seq2 As String) As AlignmentResultStru

        'seq1 ist input-read (with qualities), seq2 die Referenz

        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j As Integer

        Dim scoreMatrix(l1, l2) As Integer
        Dim matchScore As Integer = 2
        Dim AlignmentResult As AlignmentResultStru

        Dim b1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim b2() As Byte = Encoding.ASCII.GetBytes(seq2)
        Dim c4() As Byte = Encoding.ASCII.GetBytes(qual1)
        Dim m, n, maxS As Integer

        ' Row 0 and column 0 stay 0, the start value for every diagonal.
        For i = 1 To l1
            For j = 1 To l2
                If b1(i - 1) = b2(j - 1) Then
                    scoreMatrix(i, j) = scoreMatrix(i - 1, j - 1) + matchScore
                ElseIf b1(i - 1) = 88 Or b2(j - 1) = 88 Then
                    scoreMatrix(i, j) = scoreMatrix(i - 1, j - 1) + matchScore
                Else
                    scoreMatrix(i, j) = scoreMatrix(i - 1, j - 1) - matchScore
                    If scoreMatrix(i, j) < 0 Then
                        scoreMatrix(i, j) = 0
                    End If

                End If

            Next
        Next

        ' l1 + l2 + 1 slots is more than any diagonal trace can fill; the buffers are cut to the
        ' trace length afterwards.
        Dim bs1((l1 + l2)) As Byte
        Dim bs2((l1 + l2)) As Byte
        Dim bsq1((l1 + l2)) As Byte

        maxS = 0
        For i = 1 To l1
            For j = 1 To l2
                If maxS < scoreMatrix(i, j) Then
                    maxS = scoreMatrix(i, j)
                    m = i
                    n = j
                End If
            Next
        Next

        i = m
        j = n

        bs1(0) = b1(i - 1)
        bs2(0) = b2(j - 1)
        bsq1(0) = c4(i - 1)

        ' The loop stores the letters of every cell it leaves, the end cell's among them, so it
        ' starts at slot 0.
        Dim itera, iter, iterq As Integer
        itera = 0
        iter = 0
        iterq = 0

        Do While scoreMatrix(i, j) > 0

            i -= 1
            j -= 1

            bs1(itera) = b1(i)
            bs2(iter) = b2(j)
            bsq1(iterq) = c4(i)
            itera += 1
            iter += 1
            iterq += 1

        Loop

        Dim is1, is2 As Integer
        ' is1 and is2 are the counts of letters before the aligned part in seq1 and seq2; they
        ' size the flanks and the left padding.
        is1 = i
        is2 = j

        ReDim Preserve bs1(itera - 1)
        ReDim Preserve bs2(iter - 1)
        ReDim Preserve bsq1(iterq - 1)
        ' The trace collects columns from the alignment end backwards; ReverseByteArray is applied
        ' to each buffer before the marker row is built.
        bs1 = ReverseByteArray(bs1)
        bs2 = ReverseByteArray(bs2)
        bsq1 = ReverseByteArray(bsq1)

        Dim match, dif As Integer
        dif = 0
        match = 0
        Dim bC() As Byte

        ReDim bC(itera - 1)

        ' '|' for equal letters, '!' when either side is X, '.' otherwise; only '.' columns count
        ' as mismatches.
        For i = 0 To itera - 1
            If bs1(i) = bs2(i) Then
                match += 1
                bC(i) = 124
            ElseIf bs1(i) = 88 Or bs2(i) = 88 Then
                match += 1
                bC(i) = 33
            Else
                dif += 1
                bC(i) = 46

            End If

        Next

        Dim s1, s2, sQ1, sC As String
        s1 = Encoding.ASCII.GetString(bs1)
        s2 = Encoding.ASCII.GetString(bs2)
        sQ1 = Encoding.ASCII.GetString(bsq1)
        sC = Encoding.ASCII.GetString(bC)

        ' The flanks are put back around the aligned part and the shorter side is padded, so all
        ' rows line up column by column with the full sequences.
        If is2 > 0 Then
            s2 = VBLeft(seq2, is2) & s2
        End If
        If is1 > 0 Then
            s1 = VBLeft(seq1, is1) & s1
            sQ1 = VBstring(" ", is1) & sQ1
        End If

        If is1 > is2 Then
            s2 = VBstring(" ", is1 - is2) & s2
        End If

        If is1 < is2 Then
            s1 = VBstring(" ", is2 - is1) & s1
            sQ1 = VBstring(" ", is2 - is1) & sQ1
        End If

        If sC.Length < s1.Length Then
            sC = VBstring(" ", s1.Length - sC.Length) & sC
        End If

        ' n and m are where the alignment ends; the letters after them are appended as tails.
        If n < l2 Then
            s2 = s2 & VBRight(seq2, l2 - n)

        End If

        If m < l1 Then
            s1 = s1 & VBRight(seq1, l1 - m)
            sQ1 = sQ1 & VBstring(" ", l1 - m)

        End If

        If s1.Length > s2.Length Then
            s2 = s2 & VBstring(" ", s1.Length - s2.Length)

        End If

        If s1.Length < s2.Length Then
            s1 = s1 & VBstring(" ", s2.Length - s1.Length)
            sQ1 = sQ1 & VBstring(" ", s2.Length - s1.Length)
        End If

        If sC.Length < s1.Length Then
            sC = sC & VBstring(" ", s1.Length - sC.Length)
        End If

        AlignmentResult.aligns = sC
        AlignmentResult.match = match
        AlignmentResult.mismatch = dif
        AlignmentResult.seq1 = s1
        AlignmentResult.qual1 = sQ1
        AlignmentResult.seq2 = s2
        ' The score is the peak cell value, not recomputed from the markers.
        AlignmentResult.score = maxS
        AlignmentResult.alignLength = itera

        Return AlignmentResult
    End Function

    Public Function FastPairwiseAlignment_FASTQ(ByVal seq1 As String, ByVal qual1 As String, ByVal seq2 As String, _
                                    ByVal qual2 As String) As AlignmentResultStru

        'gleiche Funktion wie "FastPairwiseAlignment_FASTQ_FASTA", hier gelten beide als FASTQ (mit Qual)

        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j As Integer

        Dim scoreMatrix(l1, l2) As Integer
        Dim matchScore As Integer = 2
        Dim AlignmentResult As AlignmentResultStru

        Dim b1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim b2() As Byte = Encoding.ASCII.GetBytes(seq2)
        Dim c3() As Byte = Encoding.ASCII.GetBytes(qual1)
        Dim c4() As Byte = Encoding.ASCII.GetBytes(qual2)
        Dim m, n, maxS As Integer

        For i = 1 To l1
            For j = 1 To l2
                If b1(i - 1) = b2(j - 1) Then
                    scoreMatrix(i, j) = scoreMatrix(i - 1, j - 1) + matchScore
                ElseIf b1(i - 1) = 88 Or b2(j - 1) = 88 Then
                    scoreMatrix(i, j) = scoreMatrix(i - 1, j - 1) + matchScore
                Else
                    scoreMatrix(i, j) = scoreMatrix(i - 1, j - 1) - matchScore
                    If scoreMatrix(i, j) < 0 Then
                        scoreMatrix(i, j) = 0
                    End If

                End If

            Next
        Next

        Dim bs1((l1 + l2)) As Byte
        Dim bs2((l1 + l2)) As Byte
        Dim bsq1((l1 + l2)) As Byte
        Dim bsq2((l1 + l2)) As Byte

        maxS = 0
        For i = 1 To l1
            For j = 1 To l2
                If maxS < scoreMatrix(i, j) Then
                    maxS = scoreMatrix(i, j)
                    m = i
                    n = j
                End If
            Next
        Next

        i = m
        j = n

        bs1(0) = b1(i - 1)
        bs2(0) = b2(j - 1)
        bsq1(0) = c3(i - 1)
        bsq2(0) = c4(j - 1)

        ' The loop stores the letters of every cell it leaves, the end cell's among them, so it
        ' starts at slot 0.
        Dim itera, iter, iterq, iterq2 As Integer
        itera = 0
        iter = 0
        iterq = 0
        iterq2 = 0

        Do While scoreMatrix(i, j) > 0

            i -= 1
            j -= 1

            bs1(itera) = b1(i)
            bs2(iter) = b2(j)
            bsq1(iterq) = c3(i)
            bsq2(iterq2) = c4(j)
            itera += 1
            iter += 1
            iterq += 1
            iterq2 += 1
        Loop

        Dim is1, is2 As Integer
        is1 = i
        is2 = j

        ReDim Preserve bs1(itera - 1)
        ReDim Preserve bs2(iter - 1)
        ReDim Preserve bsq1(iterq - 1)
        ReDim Preserve bsq2(iterq2 - 1)
        bs1 = ReverseByteArray(bs1)
        bs2 = ReverseByteArray(bs2)
        bsq1 = ReverseByteArray(bsq1)
        bsq2 = ReverseByteArray(bsq2)

        Dim match, dif As Integer
        dif = 0
        match = 0
        Dim bC() As Byte

        ReDim bC(itera - 1)

        For i = 0 To itera - 1
            If bs1(i) = bs2(i) Then
                match += 1
                bC(i) = 124
            ElseIf bs1(i) = 88 Or bs2(i) = 88 Then
                match += 1
                bC(i) = 33
            Else
                dif += 1
                bC(i) = 46

            End If

        Next

        Dim s1, s2, sQ1, sQ2, sC As String
        s1 = Encoding.ASCII.GetString(bs1)
        s2 = Encoding.ASCII.GetString(bs2)
        sQ1 = Encoding.ASCII.GetString(bsq1)
        sQ2 = Encoding.ASCII.GetString(bsq2)
        sC = Encoding.ASCII.GetString(bC)

        If is2 > 0 Then
            s2 = VBLeft(seq2, is2) & s2
            ' seq2's quality row gets the same leading and trailing spaces as seq2 gets flank
            ' letters, just as seq1's quality row follows seq1.
            sQ2 = VBstring(" ", is2) & sQ2
        End If
        If is1 > 0 Then
            s1 = VBLeft(seq1, is1) & s1
            sQ1 = VBstring(" ", is1) & sQ1
        End If

        If is1 > is2 Then
            Dim pad As String = VBstring(" ", is1 - is2)
            s2 = pad & s2
            sQ2 = pad & sQ2
        End If

        If is1 < is2 Then
            Dim pad As String = VBstring(" ", is2 - is1)
            s1 = pad & s1
            sQ1 = pad & sQ1
        End If

        If sC.Length < s1.Length Then
            sC = VBstring(" ", s1.Length - sC.Length) & sC
        End If

        If n < l2 Then
            s2 = s2 & VBRight(seq2, l2 - n)
            sQ2 = sQ2 & VBstring(" ", l2 - n)
        End If

        If m < l1 Then
            s1 = s1 & VBRight(seq1, l1 - m)
            sQ1 = sQ1 & VBstring(" ", l1 - m)

        End If

        If s1.Length > s2.Length Then
            s2 = s2 & VBstring(" ", s1.Length - s2.Length)
        End If

        If s1.Length < s2.Length Then
            s1 = s1 & VBstring(" ", s2.Length - s1.Length)
            sQ1 = sQ1 & VBstring(" ", s2.Length - s1.Length)
        End If

        If sC.Length < s1.Length Then
            sC = sC & VBstring(" ", s1.Length - sC.Length)
        End If
        AlignmentResult.aligns = sC
        AlignmentResult.match = match
        AlignmentResult.mismatch = dif
        AlignmentResult.seq1 = s1
        AlignmentResult.qual1 = sQ1
        AlignmentResult.qual2 = sQ2
        AlignmentResult.seq2 = s2
        AlignmentResult.score = maxS
        AlignmentResult.alignLength = itera

        Return AlignmentResult

    End Function

    ''' <summary>
    ''' Each cell takes the best of diagonal plus match or mismatch score, up plus gap and left plus
    ''' gap, and 0 when all three are negative, which equals the maximum of those values and 0; X on
    ''' either side scores as a match. With the defaults, "ACGT" against "ACGT" scores 8. In
    ''' SimpleMode only score is filled.
    ''' </summary>
    Public Function PairwiseAlignment_SW(ByVal seq1 As String, ByVal seq2 As String, _
                                         Optional ByVal SimpleMode As Boolean = True, _
                                         Optional ByVal MatchScore As Integer = 2, _
                                         Optional ByVal MismatchScore As Integer = -1, _
                                         Optional ByVal GapScore As Integer = -3) As AlignmentResultStru

        'seq1 ist input-read, seq2 die Referenz

        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j, yy, xx As Integer

        Dim scoreMatrix(l1, l2) As Integer
        Dim mscore As Integer
        Dim PairwiseAlignmentResult As AlignmentResultStru

        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)
        Dim m, n As Integer
        Dim maxS As Double

        For i = 1 To l1
            For j = 1 To l2

                If c1(i - 1) = c2(j - 1) Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                ElseIf c1(i - 1) = 88 Or c2(j - 1) = 88 Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                Else
                    mscore = scoreMatrix(i - 1, j - 1) + MismatchScore
                End If

                yy = scoreMatrix(i - 1, j) + GapScore
                xx = scoreMatrix(i, j - 1) + GapScore

                If mscore < 0 And yy < 0 And xx < 0 Then
                    scoreMatrix(i, j) = 0
                ElseIf mscore >= yy And mscore >= xx Then
                    scoreMatrix(i, j) = mscore
                ElseIf yy >= mscore And yy >= xx Then
                    scoreMatrix(i, j) = yy
                Else
                    scoreMatrix(i, j) = xx
                End If

            Next
        Next

        maxS = 0

        For i = 1 To l1
            For j = 1 To l2
                If maxS < scoreMatrix(i, j) Then
                    maxS = scoreMatrix(i, j)
                    m = i
                    n = j
                End If
            Next
        Next

        Dim temp1, temp2 As String

        If Not SimpleMode Then

            i = m
            j = n
            temp1 = ""
            temp2 = ""

            ' The trace starts with the best cell's letters and steps to whichever neighbour holds
            ' the highest score, preferring diagonal, then up, on ties, writing '-' for a skipped
            ' letter; it ends when all three neighbours are 0.
            temp1 = seq1(i - 1)
            temp2 = seq2(j - 1)

            Do While scoreMatrix(i, j) > 0

                mscore = scoreMatrix(i - 1, j - 1)
                yy = scoreMatrix(i - 1, j)
                xx = scoreMatrix(i, j - 1)

                If mscore = 0 And yy = 0 And xx = 0 Then
                    Exit Do
                End If

                If mscore >= yy And mscore >= xx Then
                    i -= 1
                    j -= 1
                    temp1 = seq1(i - 1) & temp1
                    temp2 = seq2(j - 1) & temp2
                ElseIf yy >= mscore And yy >= xx Then
                    i -= 1
                    temp1 = seq1(i - 1) & temp1
                    temp2 = "-" & temp2
                Else
                    j -= 1
                    temp1 = "-" & temp1
                    temp2 = seq2(j - 1) & temp2
                End If

            Loop

            'vor dem Alignment die restlichen Sequenzen anhaengen
            If i > 1 Then
                ' The trace stopped with seq1's i-th letter already added, so i - 1 letters go
                ' before it; the shorter prefix is then padded with spaces on the left.
                temp1 = Left(seq1, i - 1) & temp1
            End If

            If j > 1 Then
                temp2 = Left(seq2, j - 1) & temp2
            End If
            If temp1.Length > temp2.Length Then
                temp2 = VBstring(" ", temp1.Length - temp2.Length) & temp2
            ElseIf temp1.Length < temp2.Length Then
                temp1 = VBstring(" ", temp2.Length - temp1.Length) & temp1
            End If

            'now tail both sequence 1 & 2 "synchronized" to their original sizes (full seq)
            If m < seq1.Length Then
                ' Tails after the best cell are appended and the shorter row padded on the right,
                ' so both rows end up the same length.
                temp1 = temp1 & Mid(seq1, m + 1)
            End If
            If n < seq2.Length Then
                temp2 = temp2 & Mid(seq2, n + 1)
            End If

            If temp1.Length > temp2.Length Then
                temp2 = temp2 & VBstring(" ", temp1.Length - temp2.Length)
            ElseIf temp1.Length < temp2.Length Then
                temp1 = temp1 & VBstring(" ", temp2.Length - temp1.Length)
            End If

            PairwiseAlignmentResult.seq1 = temp1
            PairwiseAlignmentResult.seq2 = temp2

            PairwiseAlignmentResult.match = 0
            PairwiseAlignmentResult.mismatch = 0
            PairwiseAlignmentResult.gap = 0
            Dim c3() As Byte
            ReDim c3(temp1.Length - 1)
            c1 = Encoding.ASCII.GetBytes(temp1)
            c2 = Encoding.ASCII.GetBytes(temp2)

            ' Columns where either row has a space or control character are padding and get a
            ' space; otherwise '|' equal, '-' gap, '!' X, '.' mismatch, tested in that order.
            For i = 0 To temp1.Length - 1
                If c1(i) > 32 And c2(i) > 32 Then
                    'both valid nucleotides
                    If c1(i) = c2(i) Then   'match
                        PairwiseAlignmentResult.match += 1
                        c3(i) = 124
                    ElseIf c1(i) = 45 Or c2(i) = 45 Then
                        'gap
                        PairwiseAlignmentResult.gap += 1
                        c3(i) = 45
                    ElseIf c1(i) = 88 Or c2(i) = 88 Then
                        'X
                        PairwiseAlignmentResult.match += 1
                        c3(i) = 33
                    Else
                        'mismatch
                        PairwiseAlignmentResult.mismatch += 1
                        c3(i) = 46
                    End If
                Else
                    c3(i) = 32
                End If
            Next
            PairwiseAlignmentResult.aligns = Encoding.ASCII.GetString(c3)

        End If

        PairwiseAlignmentResult.score = maxS

        Return PairwiseAlignmentResult

    End Function

    ''' <summary>
    ''' The end cell is the first maximum in row order, and the trace collects columns backwards
    ''' into byte buffers. Gaps are '-' in the rows and '~' (gap in seq1) or '_' (gap in seq2) in
    ''' the marker row.
    ''' </summary>
    Public Function PairwiseAlignment_SW2(ByVal seq1 As String, ByVal seq2 As String, _
                                          Optional ByVal SimpleMode As Boolean = True, _
                                          Optional ByVal MatchScore As Integer = 2, _
                                          Optional ByVal MismatchScore As Integer = -1, _
                                          Optional ByVal GapScore As Integer = -3) As AlignmentResultStru

        'seq1 ist input-read, seq2 die Referenz
        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j, yy, xx As Integer

        Dim scoreMatrix(l1, l2) As Integer
        Dim mscore As Integer
        Dim PairwiseAlignmentResult As AlignmentResultStru

        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)

        For i = 1 To l1
            For j = 1 To l2

                If c1(i - 1) = c2(j - 1) Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                ElseIf c1(i - 1) = 88 Or c2(j - 1) = 88 Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                Else
                    mscore = scoreMatrix(i - 1, j - 1) + MismatchScore
                End If

                yy = scoreMatrix(i - 1, j) + GapScore
                xx = scoreMatrix(i, j - 1) + GapScore

                ' Up wins only when strictly above the diagonal score; left takes the remaining
                ' cases, and the result is then floored at 0.
                If mscore >= yy And mscore >= xx Then
                    scoreMatrix(i, j) = mscore
                ElseIf yy > mscore And yy >= xx Then
                    scoreMatrix(i, j) = yy
                Else
                    scoreMatrix(i, j) = xx
                End If

                If scoreMatrix(i, j) < 0 Then scoreMatrix(i, j) = 0

            Next
        Next
        Dim bs1() As Byte = New Byte((l1 + l2)) {}
        Dim bs2() As Byte = New Byte((l1 + l2)) {}
        Dim m, n As Integer
        Dim maxS As Integer
        Dim temp, temp1, temp2 As String

        maxS = 0
        For i = 1 To l1
            For j = 1 To l2
                If maxS < scoreMatrix(i, j) Then
                    maxS = scoreMatrix(i, j)
                    m = i
                    n = j
                End If
            Next
        Next

        If Not SimpleMode Then

            i = m
            j = n
            Dim p As Integer = 0
            Dim q As Integer = 0

            ' Runs while the current cell is positive and both indices are above 0; reaching i = 1
            ' takes a final diagonal step, so the read's first letter ends the trace.
            Do While scoreMatrix(i, j) > 0 And i > 0 And j > 0
                'd.h. bis entweder Ende des Adapters erreicht oder bis Ende des Reads erreicht.
                mscore = scoreMatrix(i - 1, j - 1)
                yy = scoreMatrix(i - 1, j)
                xx = scoreMatrix(i, j - 1)
                If i = 1 Then
                    'end of read.
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                    Exit Do

                End If
                ' Equal letters take the diagonal step at once, and the same iteration then makes
                ' a second move chosen from the neighbour scores read before that step.
                If c1(i - 1) = c2(j - 1) OrElse i = 1 Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If

                If i = 0 Or j = 0 Then
                    Exit Do
                End If

                ' All three neighbours 0: the current cell's letter pair is stored as the
                ' alignment start and the trace ends.
                If mscore = 0 And yy = 0 And xx = 0 Then

                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                    Exit Do
                End If

                If mscore >= yy And mscore >= xx Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                ElseIf yy > mscore And yy >= xx Then
                    i -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = 45
                    q += 1
                Else
                    j -= 1
                    bs1(p) = 45
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If

            Loop

            ReDim Preserve bs1(p - 1)
            ReDim Preserve bs2(q - 1)
            Dim match, mm, gap As Integer
            bs1 = ReverseByteArray(bs1)
            bs2 = ReverseByteArray(bs2)
            match = 0
            mm = 0
            gap = 0
            Dim bs3(p - 1) As Byte
            ' Marker row: '|' equal, '!' X, '~' gap in seq1, '_' gap in seq2, '.' mismatch.
            For i = 0 To p - 1

                If bs1(i) = bs2(i) Then
                    match += 1
                    bs3(i) = 124
                ElseIf bs1(i) = 88 Or bs2(i) = 88 Then
                    match += 1

                    bs3(i) = 33
                ElseIf bs1(i) = 45 Then
                    gap += 1
                    bs3(i) = 126
                ElseIf bs2(i) = 45 Then
                    gap += 1
                    bs3(i) = 95
                Else
                    mm += 1
                    bs3(i) = 46

                End If

            Next
            temp1 = Encoding.ASCII.GetString(bs1)
            temp2 = Encoding.ASCII.GetString(bs2)
            temp = Encoding.ASCII.GetString(bs3)

            ' i and j are now the counts of letters before the alignment start; they become the
            ' flanks and the left padding.
            If j > 0 Then
                temp2 = VBLeft(seq2, j) & temp2
            End If

            If i > 0 Then
                temp1 = VBLeft(seq1, i) & temp1
            End If

            If i > j Then
                temp2 = VBstring(" ", i - j) & temp2
            End If

            If i < j Then
                temp1 = VBstring(" ", j - i) & temp1
            End If

            If temp.Length < temp1.Length Then
                temp = VBstring(" ", temp1.Length - temp.Length) & temp
            End If

            'now tail both sequence 1 & 2 "synchronized" to their original sizes (full seq)
            If n < l2 Then
                temp2 = temp2 & VBRight(seq2, l2 - n)
            End If
            If m < l1 Then
                temp1 = temp1 & VBRight(seq1, l1 - m)
            End If

            If temp1.Length > temp2.Length Then
                temp2 = temp2 & VBstring(" ", temp1.Length - temp2.Length)
            End If

            If temp1.Length < temp2.Length Then
                temp1 = temp1 & VBstring(" ", temp2.Length - temp1.Length)
            End If

            If temp.Length < temp1.Length Then
                temp = temp & VBstring(" ", temp1.Length - temp.Length)
            End If

            PairwiseAlignmentResult.aligns = temp
            PairwiseAlignmentResult.match = match
            PairwiseAlignmentResult.mismatch = mm
            PairwiseAlignmentResult.seq1 = temp1
            PairwiseAlignmentResult.seq2 = temp2
            ' alignLength is the number of trace columns, gaps included.
            PairwiseAlignmentResult.alignLength = p
            PairwiseAlignmentResult.gap = gap

        End If

        PairwiseAlignmentResult.score = maxS

        Return PairwiseAlignmentResult

    End Function

    ''' <summary>
    ''' The trace stops early only when it meets a cell whose three neighbours are all 0; otherwise
    ''' it runs until i or j reaches 0. If no last-row cell scores above zero, m and n stay 0, the
    ''' trace does not run and p is 0.
    ''' </summary>
    Public Function PairwiseAlignment_SW2sg(ByVal seq1 As String, ByVal seq2 As String, _
                                            Optional ByVal SimpleMode As Boolean = True, _
                                            Optional ByVal MatchScore As Integer = 2, _
                                            Optional ByVal MismatchScore As Integer = -1, _
                                            Optional ByVal GapScore As Integer = -3) As AlignmentResultStru

        '作为SW2，但只在read末端取最高分，回溯直到序列开头
        'seq1 ist input-read, seq2 die Referenz
        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j, yy, xx As Integer

        Dim scoreMatrix(l1, l2) As Integer
        Dim mscore As Integer
        Dim PairwiseAlignmentResult As AlignmentResultStru

        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)

        For i = 1 To l1
            For j = 1 To l2

                If c1(i - 1) = c2(j - 1) Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                ElseIf c1(i - 1) = 88 Or c2(j - 1) = 88 Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                Else
                    mscore = scoreMatrix(i - 1, j - 1) + MismatchScore
                End If

                yy = scoreMatrix(i - 1, j) + GapScore
                xx = scoreMatrix(i, j - 1) + GapScore

                If mscore >= yy And mscore >= xx Then
                    scoreMatrix(i, j) = mscore
                ElseIf yy > mscore And yy >= xx Then
                    scoreMatrix(i, j) = yy
                Else
                    scoreMatrix(i, j) = xx
                End If

                If scoreMatrix(i, j) < 0 Then scoreMatrix(i, j) = 0

            Next
        Next
        Dim bs1() As Byte = New Byte((l1 + l2)) {}
        Dim bs2() As Byte = New Byte((l1 + l2)) {}
        Dim m, n As Integer
        Dim maxS As Integer
        Dim temp, temp1, temp2 As String

        maxS = 0
        ' Only row l1 is searched.
        i = l1
        For j = 1 To l2
            If maxS < scoreMatrix(i, j) Then
                maxS = scoreMatrix(i, j)
                m = i
                n = j
            End If
        Next

        If Not SimpleMode Then

            i = m
            j = n
            Dim p As Integer = 0
            Dim q As Integer = 0

            Do Until i < 1 Or j < 1
                mscore = scoreMatrix(i - 1, j - 1)
                yy = scoreMatrix(i - 1, j)
                xx = scoreMatrix(i, j - 1)

                If c1(i - 1) = c2(j - 1) OrElse i = 1 Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If

                If i = 0 Or j = 0 Then
                    Exit Do
                End If

                If mscore = 0 And yy = 0 And xx = 0 Then

                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                    Exit Do
                End If

                If mscore >= yy And mscore >= xx Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                ElseIf yy > mscore And yy >= xx Then
                    i -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = 45
                    q += 1
                Else
                    j -= 1
                    bs1(p) = 45
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If

            Loop

            ReDim Preserve bs1(p - 1)
            ReDim Preserve bs2(q - 1)
            Dim match, mm, gap As Integer
            bs1 = ReverseByteArray(bs1)
            bs2 = ReverseByteArray(bs2)
            match = 0
            mm = 0
            gap = 0
            Dim bs3(p - 1) As Byte
            For i = 0 To p - 1

                If bs1(i) = bs2(i) Then
                    match += 1
                    bs3(i) = 124
                ElseIf bs1(i) = 88 Or bs2(i) = 88 Then
                    match += 1

                    bs3(i) = 33
                ElseIf bs1(i) = 45 Then
                    gap += 1
                    bs3(i) = 126
                ElseIf bs2(i) = 45 Then
                    gap += 1
                    bs3(i) = 95
                Else
                    mm += 1
                    bs3(i) = 46

                End If

            Next
            temp1 = Encoding.ASCII.GetString(bs1)
            temp2 = Encoding.ASCII.GetString(bs2)
            temp = Encoding.ASCII.GetString(bs3)

            If j > 0 Then
                temp2 = VBLeft(seq2, j) & temp2
            End If

            If i > 0 Then
                temp1 = VBLeft(seq1, i) & temp1
            End If

            If i > j Then
                temp2 = VBstring(" ", i - j) & temp2
            End If

            If i < j Then
                temp1 = VBstring(" ", j - i) & temp1
            End If

            If temp.Length < temp1.Length Then
                temp = VBstring(" ", temp1.Length - temp.Length) & temp
            End If

            'now tail both sequence 1 & 2 "synchronized" to their original sizes (full seq)
            If n < l2 Then
                temp2 = temp2 & VBRight(seq2, l2 - n)
            End If
            If m < l1 Then
                temp1 = temp1 & VBRight(seq1, l1 - m)
            End If

            If temp1.Length > temp2.Length Then
                temp2 = temp2 & VBstring(" ", temp1.Length - temp2.Length)
            End If

            If temp1.Length < temp2.Length Then
                temp1 = temp1 & VBstring(" ", temp2.Length - temp1.Length)
            End If

            If temp.Length < temp1.Length Then
                temp = temp & VBstring(" ", temp1.Length - temp.Length)
            End If

            PairwiseAlignmentResult.aligns = temp
            PairwiseAlignmentResult.match = match
            PairwiseAlignmentResult.mismatch = mm
            PairwiseAlignmentResult.seq1 = temp1
            PairwiseAlignmentResult.seq2 = temp2
            PairwiseAlignmentResult.alignLength = p
            PairwiseAlignmentResult.gap = gap

        End If

        PairwiseAlignmentResult.score = maxS
        Return PairwiseAlignmentResult

    End Function

    ''' <summary>
    ''' With d = 3, row 1 covers columns 1 to 8, so the reference position never falls behind the
    ''' read position. Cells outside the band stay 0 and the maximum is searched in the same band.
    ''' After the trace, a gap-placement trial and two marker fix-ups may lower the mismatch count.
    ''' </summary>
    Public Function PairwiseAlignment_SW2r(ByVal seq1 As String, ByVal seq2 As String, _
                                           Optional ByVal SimpleMode As Boolean = True, _
                                           Optional ByVal MatchScore As Integer = 2, _
                                           Optional ByVal MismatchScore As Integer = -1, _
                                           Optional ByVal GapScore As Integer = -3, _
                                           Optional ByVal d As Integer = 3) As AlignmentResultStru
        '作为SW2的修改版，banded version
        'seq1 ist input-read, seq2 die Referenz
        'nur das Band j = i .. i + 2d + 1 wird berechnet
        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j, yy, xx As Integer

        Dim mscore As Integer
        Dim PairwiseAlignmentResult As AlignmentResultStru
        Dim scoreMatrix(l1, l2) As Integer
        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)
        Dim s1 As Integer

        For i = 1 To l1
            ' The band starts at the diagonal j = i, so columns left of it are never filled.
            s1 = i + 2 * d + 1
            If s1 > l2 Then s1 = l2
            For j = i To s1
                If c1(i - 1) = c2(j - 1) Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                ElseIf c1(i - 1) = 88 Or c2(j - 1) = 88 Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                Else
                    mscore = scoreMatrix(i - 1, j - 1) + MismatchScore
                End If

                yy = scoreMatrix(i - 1, j) + GapScore
                xx = scoreMatrix(i, j - 1) + GapScore

                If mscore >= yy And mscore >= xx Then
                    scoreMatrix(i, j) = mscore
                ElseIf yy > mscore And yy >= xx Then
                    scoreMatrix(i, j) = yy
                Else
                    scoreMatrix(i, j) = xx
                End If

                If scoreMatrix(i, j) < 0 Then scoreMatrix(i, j) = 0
            Next
        Next
        Dim bs1() As Byte = New Byte(l1 + l2) {}
        Dim bs2() As Byte = New Byte(l1 + l2) {}
        Dim bs3() As Byte = New Byte(l1 + l2) {}
        Dim m0, n0 As Integer 'position of the maximum
        Dim i0, j0 As Integer 'start of the alignment
        Dim g As Integer
        Dim pos As Integer
        Dim maxS As Integer
        Dim temp, temp1, temp2 As String

        maxS = 0

        For i = 1 To l1
            s1 = i + 2 * d + 1
            If s1 > l2 Then s1 = l2
            For j = i To s1
                If maxS < scoreMatrix(i, j) Then
                    maxS = scoreMatrix(i, j)
                    m0 = i
                    n0 = j
                End If
            Next
        Next

        If Not SimpleMode Then

            i = m0
            j = n0
            Dim p As Integer = 0
            Dim q As Integer = 0

            Do While scoreMatrix(i, j) > 0
                mscore = scoreMatrix(i - 1, j - 1)
                yy = scoreMatrix(i - 1, j)
                xx = scoreMatrix(i, j - 1)
                If i = 1 Then
                    'end of read.
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                    Exit Do

                End If
                If c1(i - 1) = c2(j - 1) OrElse i = 1 Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If
                If mscore = 0 And yy = 0 And xx = 0 Then

                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                    Exit Do

                End If

                If mscore >= yy And mscore >= xx Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                ElseIf yy > mscore And yy >= xx Then
                    i -= 1
                    bs1(p) = c1(i) + 32 'lower case marks the nucleotide opposite a gap
                    p += 1
                    bs2(q) = 45
                    q += 1
                Else
                    j -= 1
                    bs1(p) = 45
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If

            Loop

            ' i0 and j0 are the counts of letters before the alignment start.
            i0 = i
            j0 = j

            ReDim Preserve bs1(p - 1)
            ReDim Preserve bs2(q - 1)

            bs1 = ReverseByteArray(bs1)
            bs2 = ReverseByteArray(bs2)

            ' bs1o is a trial with the first gap in seq1 removed: the letters before it (while at
            ' most 10 are counted) move one column right and a space opens at the left, so "ACG-T"
            ' becomes " ACGT".
            Dim bs1o() As Byte = bs1.Clone
            Dim ambiguity As Boolean = False
            For i = 0 To p - 1
                If bs1(i) > 32 Then
                    If bs1(i) = 45 Then
                        'moving out of gap area
                        ambiguity = True
                        For j = i To i - g + 1 Step -1
                            bs1o(j) = bs1(j - 1)
                        Next
                        bs1o(i - g) = 32
                        'end the search because after left move, all followed gap run counts.
                        Exit For

                    End If
                    g += 1
                    If g > 10 Then
                        'maximal loop 10 steps
                        Exit For
                    End If
                End If
            Next

            Dim ms1, ms2, ms4 As Integer
            ms1 = 0
            ms2 = 0
            ms4 = 0

            ' Both versions are scored by GenerateAligns, and the shifted one is used only when it
            ' has fewer mismatches plus gaps.
            Dim al1 As AlignmentStatStru = GenerateAligns(bs1, bs2)
            Dim m1 As Integer = al1.mismatch + al1.gaps
            ms1 = al1.match
            ms2 = al1.mismatch
            ms4 = al1.gaps
            bs3 = al1.alignsbyte

            If ambiguity Then
                'ambiguity: bs1 original, bs1o gap-moved. the one with fewer mismatches and gaps is taken.
                Dim al2 As AlignmentStatStru = GenerateAligns(bs1o, bs2)

                If al2.mismatch + al2.gaps < m1 Then
                    ms1 = al2.match
                    ms2 = al2.mismatch
                    ms4 = al2.gaps
                    bs1 = bs1o
                    bs3 = al2.alignsbyte
                End If
            End If

            temp = Encoding.ASCII.GetString(bs3)

            pos = 0
            'check every "._" in the alignment and set it to "_|"
            'The underline indicates a nucleotide shifted by 1 next to the gap; it is moved into the gap here.
            Do
                ' temp still holds the markers from before the fix-ups, so each pair is searched
                ' in the original marker row.
                pos = temp.IndexOf("._", pos)
                If pos < 0 Then Exit Do
                ' The read letter beside a seq2 gap is lowercase, hence + 32. C over A followed by
                ' a over - becomes c over - followed by A over A, the markers "._" turn into "_|",
                ' and one mismatch is removed.
                If bs1(pos + 1) = bs2(pos) + 32 Then

                    bs3(pos) = 95
                    bs3(pos + 1) = 124

                    bs1(pos) += 32
                    bs1(pos + 1) -= 32
                    bs2(pos + 1) = bs2(pos)
                    bs2(pos) = 45

                    ms2 -= 1
                    'lower the mismatch
                End If

                pos += 1
            Loop

            pos = 0
            Do

                ' A mismatch followed by a seq1 gap moves the read letter right when it equals the
                ' next reference letter: G over T followed by - over G becomes - over T followed
                ' by G over G, markers "~|".
                pos = temp.IndexOf(".~", pos)

                If pos >= 0 Then
                    If bs1(pos) = bs2(pos + 1) Then

                        bs3(pos) = 126
                        bs3(pos + 1) = 124

                        bs1(pos + 1) = bs1(pos) ' move the nucleotide to the gap-following position
                        bs1(pos) = 45

                        ms2 -= 1

                    End If
                    pos += 1
                Else
                    Exit Do

                End If

            Loop

            temp1 = Encoding.ASCII.GetString(bs1)
            temp2 = Encoding.ASCII.GetString(bs2)
            temp = Encoding.ASCII.GetString(bs3)

            ' Flanks and tails follow the same rules as in PairwiseAlignment_SW2, with i0, j0 for
            ' the start and m0, n0 for the end.
            If j0 > 0 Then
                temp2 = VBLeft(seq2, j0) & temp2
            End If

            If i0 > 0 Then
                temp1 = VBLeft(seq1, i0) & temp1
            End If

            If i0 > j0 Then
                temp2 = VBstring(" ", i0 - j0) & temp2
            End If

            If i0 < j0 Then
                temp1 = VBstring(" ", j0 - i0) & temp1
            End If

            If temp.Length < temp1.Length Then
                temp = VBstring(" ", temp1.Length - temp.Length) & temp
            End If

            'now tail both sequence 1 & 2 "synchronized" to their original sizes (full seq)
            If n0 < l2 Then
                temp2 = temp2 & VBRight(seq2, l2 - n0)
            End If
            If m0 < l1 Then
                temp1 = temp1 & VBRight(seq1, l1 - m0)
            End If

            If temp1.Length > temp2.Length Then
                temp2 = temp2 & VBstring(" ", temp1.Length - temp2.Length)
            End If

            If temp1.Length < temp2.Length Then
                temp1 = temp1 & VBstring(" ", temp2.Length - temp1.Length)
            End If

            If temp.Length < temp1.Length Then
                temp = temp & VBstring(" ", temp1.Length - temp.Length)
            End If

            PairwiseAlignmentResult.aligns = temp
            PairwiseAlignmentResult.match = ms1
            PairwiseAlignmentResult.mismatch = ms2
            PairwiseAlignmentResult.seq1 = temp1
            PairwiseAlignmentResult.seq2 = temp2
            PairwiseAlignmentResult.alignLength = p
            PairwiseAlignmentResult.gap = ms4

        End If
        PairwiseAlignmentResult.score = maxS

        Return PairwiseAlignmentResult

    End Function

    ''' <summary>
    ''' The end cell is searched only in the last row's band, and the trace stops early only at a
    ''' cell whose three neighbours are all 0, otherwise running until i or j reaches 0.
    ''' Gap-placement trial and marker fix-ups follow PairwiseAlignment_SW2r.
    ''' </summary>
    Public Function PairwiseAlignment_SW2rsg(ByVal seq1 As String, ByVal seq2 As String, _
                                           Optional ByVal SimpleMode As Boolean = True, _
                                           Optional ByVal MatchScore As Integer = 2, _
                                           Optional ByVal MismatchScore As Integer = -1, _
                                           Optional ByVal GapScore As Integer = -3, _
                                           Optional ByVal d As Integer = 3) As AlignmentResultStru
        'PairwiseAlignment_SW2r的版本：只在read末端取最高分，回溯直到序列开头
        'seq1 ist input-read, seq2 die Referenz
        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j, yy, xx As Integer

        Dim mscore As Integer
        Dim PairwiseAlignmentResult As AlignmentResultStru
        Dim scoreMatrix(l1, l2) As Integer
        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)
        Dim s1 As Integer

        For i = 1 To l1
            s1 = i + 2 * d + 1
            If s1 > l2 Then s1 = l2
            For j = i To s1
                If c1(i - 1) = c2(j - 1) Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                ElseIf c1(i - 1) = 88 Or c2(j - 1) = 88 Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                Else
                    mscore = scoreMatrix(i - 1, j - 1) + MismatchScore
                End If

                yy = scoreMatrix(i - 1, j) + GapScore
                xx = scoreMatrix(i, j - 1) + GapScore

                If mscore >= yy And mscore >= xx Then
                    scoreMatrix(i, j) = mscore
                ElseIf yy > mscore And yy >= xx Then
                    scoreMatrix(i, j) = yy
                Else
                    scoreMatrix(i, j) = xx
                End If

                If scoreMatrix(i, j) < 0 Then scoreMatrix(i, j) = 0
            Next
        Next

        Dim bs1() As Byte = New Byte(l1 + l2) {}
        Dim bs2() As Byte = New Byte(l1 + l2) {}
        Dim bs3() As Byte = New Byte(l1 + l2) {}
        Dim m0, n0 As Integer 'position of the maximum
        Dim i0, j0 As Integer 'start of the alignment
        Dim g As Integer
        Dim pos As Integer
        Dim maxS As Integer
        Dim temp, temp1, temp2 As String

        maxS = 0

        ' Only row l1 is searched, within its band, columns l1 to l1 + 2d + 1.
        i = l1
        s1 = i + 2 * d + 1
        If s1 > l2 Then s1 = l2
        For j = i To s1
            If maxS < scoreMatrix(i, j) Then
                maxS = scoreMatrix(i, j)
                m0 = i
                n0 = j
            End If
        Next

        If Not SimpleMode Then

            i = m0
            j = n0
            Dim p As Integer = 0
            Dim q As Integer = 0

            Do Until i = 0 Or j = 0
                mscore = scoreMatrix(i - 1, j - 1)
                yy = scoreMatrix(i - 1, j)
                xx = scoreMatrix(i, j - 1)
                If i = 1 Then
                    'end of read.
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                    Exit Do

                End If
                If c1(i - 1) = c2(j - 1) OrElse i = 1 Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If
                If mscore = 0 And yy = 0 And xx = 0 Then

                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                    Exit Do

                End If

                If mscore >= yy And mscore >= xx Then
                    i -= 1
                    j -= 1
                    bs1(p) = c1(i)
                    p += 1
                    bs2(q) = c2(j)
                    q += 1
                ElseIf yy > mscore And yy >= xx Then
                    i -= 1
                    bs1(p) = c1(i) + 32 'lower case marks the nucleotide opposite a gap
                    p += 1
                    bs2(q) = 45
                    q += 1
                Else
                    j -= 1
                    bs1(p) = 45
                    p += 1
                    bs2(q) = c2(j)
                    q += 1

                End If

            Loop

            i0 = i
            j0 = j

            ReDim Preserve bs1(p - 1)
            ReDim Preserve bs2(q - 1)

            bs1 = ReverseByteArray(bs1)
            bs2 = ReverseByteArray(bs2)

            Dim bs1o() As Byte = bs1.Clone
            Dim ambiguity As Boolean = False
            For i = 0 To p - 1
                If bs1(i) > 32 Then
                    If bs1(i) = 45 Then
                        'moving out of gap area
                        ambiguity = True
                        For j = i To i - g + 1 Step -1
                            bs1o(j) = bs1(j - 1)
                        Next
                        bs1o(i - g) = 32
                        'end the search because after left move, all followed gap run counts.
                        Exit For

                    End If
                    g += 1
                    If g > 10 Then
                        'maximal loop 10 steps
                        Exit For
                    End If
                End If
            Next

            Dim ms1, ms2, ms4 As Integer
            ms1 = 0
            ms2 = 0
            ms4 = 0

            Dim al1 As AlignmentStatStru = GenerateAligns(bs1, bs2)
            Dim m1 As Integer = al1.mismatch + al1.gaps
            ms1 = al1.match
            ms2 = al1.mismatch
            ms4 = al1.gaps
            bs3 = al1.alignsbyte

            If ambiguity Then
                'ambiguity: bs1 original, bs1o gap-moved. the one with fewer mismatches and gaps is taken.
                Dim al2 As AlignmentStatStru = GenerateAligns(bs1o, bs2)

                If al2.mismatch + al2.gaps < m1 Then
                    ms1 = al2.match
                    ms2 = al2.mismatch
                    ms4 = al2.gaps
                    bs1 = bs1o
                    bs3 = al2.alignsbyte
                End If
            End If

            temp = Encoding.ASCII.GetString(bs3)

            pos = 0
            'check every "._" in the alignment and set it to "_|"
            Do
                pos = temp.IndexOf("._", pos)
                If pos < 0 Then Exit Do
                If bs1(pos + 1) = bs2(pos) + 32 Then

                    bs3(pos) = 95
                    bs3(pos + 1) = 124

                    bs1(pos) += 32
                    bs1(pos + 1) -= 32
                    bs2(pos + 1) = bs2(pos)
                    bs2(pos) = 45

                    ms2 -= 1
                    'lower the mismatch
                End If

                pos += 1
            Loop

            pos = 0
            Do

                pos = temp.IndexOf(".~", pos)

                If pos >= 0 Then
                    If bs1(pos) = bs2(pos + 1) Then

                        bs3(pos) = 126
                        bs3(pos + 1) = 124

                        bs1(pos + 1) = bs1(pos) ' move the nucleotide to the gap-following position
                        bs1(pos) = 45

                        ms2 -= 1

                    End If
                    pos += 1
                Else
                    Exit Do

                End If

            Loop

            temp1 = Encoding.ASCII.GetString(bs1)
            temp2 = Encoding.ASCII.GetString(bs2)
            temp = Encoding.ASCII.GetString(bs3)

            If j0 > 0 Then
                temp2 = VBLeft(seq2, j0) & temp2
            End If

            If i0 > 0 Then
                temp1 = VBLeft(seq1, i0) & temp1
            End If

            If i0 > j0 Then
                temp2 = VBstring(" ", i0 - j0) & temp2
            End If

            If i0 < j0 Then
                temp1 = VBstring(" ", j0 - i0) & temp1
            End If

            If temp.Length < temp1.Length Then
                temp = VBstring(" ", temp1.Length - temp.Length) & temp
            End If

            'now tail both sequence 1 & 2 "synchronized" to their original sizes (full seq)
            If n0 < l2 Then
                temp2 = temp2 & VBRight(seq2, l2 - n0)
            End If
            If m0 < l1 Then
                temp1 = temp1 & VBRight(seq1, l1 - m0)
            End If

            If temp1.Length > temp2.Length Then
                temp2 = temp2 & VBstring(" ", temp1.Length - temp2.Length)
            End If

            If temp1.Length < temp2.Length Then
                temp1 = temp1 & VBstring(" ", temp2.Length - temp1.Length)
            End If

            If temp.Length < temp1.Length Then
                temp = temp & VBstring(" ", temp1.Length - temp.Length)
            End If

            PairwiseAlignmentResult.aligns = temp
            PairwiseAlignmentResult.match = ms1
            PairwiseAlignmentResult.mismatch = ms2
            PairwiseAlignmentResult.seq1 = temp1
            PairwiseAlignmentResult.seq2 = temp2
            PairwiseAlignmentResult.alignLength = p
            PairwiseAlignmentResult.gap = ms4

        End If
        PairwiseAlignmentResult.score = maxS

        Return PairwiseAlignmentResult

    End Function

    ''' <summary>
    ''' Counts and marker bytes produced by GenerateAligns.
    ''' </summary>
    Public Structure AlignmentStatStru
        Dim match As Integer
        Dim mismatch As Integer
        Dim gaps As Integer
        Dim alignsbyte() As Byte
    End Structure

    ''' <summary>
    ''' Builds the marker row column by column: ' ' where either side is a space (not counted), '|'
    ''' equal, '!' when either is X, '~' gap in the first row, '_' gap in the second, '.' mismatch.
    ''' Bytes are compared as given, so case matters; t2c must be at least as long as t1c.
    ''' </summary>
    Public Function GenerateAligns(ByRef t1c() As Byte, ByRef t2c() As Byte) As AlignmentStatStru

        Dim match, mm, gp As Integer
        Dim p As Integer = t1c.GetUpperBound(0)
        Dim a12, a22 As Byte
        Dim bc(p) As Byte
        match = 0
        mm = 0
        gp = 0

        For i As Integer = 0 To p
            a12 = t1c(i)
            a22 = t2c(i)

            If a12 > 96 Then a12 -= 32
            If a22 > 96 Then a22 -= 32
            If t1c(i) = 32 Then
                bc(i) = 32
            ElseIf t2c(i) = 32 Then
                bc(i) = 32
            ElseIf t1c(i) = t2c(i) Then   'match
                match += 1
                bc(i) = 124
            ElseIf t1c(i) = 88 Or t2c(i) = 88 Then
                match += 1
                bc(i) = 33
            ElseIf t1c(i) = 45 Then
                gp += 1
                bc(i) = 126
            ElseIf t2c(i) = 45 Then
                gp += 1
                bc(i) = 95
            Else
                mm += 1
                bc(i) = 46
            End If
        Next

        GenerateAligns.match = match
        GenerateAligns.mismatch = mm
        GenerateAligns.gaps = gp
        GenerateAligns.alignsbyte = bc

    End Function

    ''' <summary>
    ''' Same recurrence as PairwiseAlignment_SW, always traced back, with both quality strings
    ''' carried along; gap columns hold '-' in the sequence row and a space in the quality row. The
    ''' marker row has only '|', '!' and '.', so a gap column is marked '.' and counted as a
    ''' mismatch.
    ''' </summary>
    Public Function PairwiseAlignment_SW_FASTQ(ByVal seq1 As String, ByVal qual1 As String, ByVal seq2 As String, _
                                               ByVal qual2 As String, _
                                               Optional ByVal MatchScore As Integer = 2, _
                                               Optional ByVal MismatchScore As Integer = -1, _
                                               Optional ByVal GapScore As Integer = -3) As AlignmentResultStru

        'seq1 ist input-read, seq2 die Referenz, beide mit Qualitaeten

        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim i, j, yy, xx As Integer

        Dim scoreMatrix(l1, l2) As Integer
        Dim mscore As Integer
        Dim PairwiseAlignmentResult As AlignmentResultStru

        Dim bs1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim bs2() As Byte = Encoding.ASCII.GetBytes(seq2)
        Dim bsq1() As Byte = Encoding.ASCII.GetBytes(qual1)
        Dim bsq2() As Byte = Encoding.ASCII.GetBytes(qual2)
        Dim m, n As Integer
        Dim maxS As Integer

        For i = 1 To l1
            For j = 1 To l2

                If bs1(i - 1) = bs2(j - 1) Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                ElseIf bs1(i - 1) = 88 Or bs2(j - 1) = 88 Then
                    mscore = scoreMatrix(i - 1, j - 1) + MatchScore
                Else
                    mscore = scoreMatrix(i - 1, j - 1) + MismatchScore
                End If

                yy = scoreMatrix(i - 1, j) + GapScore
                xx = scoreMatrix(i, j - 1) + GapScore

                If mscore < 0 And yy < 0 And xx < 0 Then
                    scoreMatrix(i, j) = 0
                ElseIf mscore >= yy And mscore >= xx Then
                    scoreMatrix(i, j) = mscore
                ElseIf yy >= mscore And yy >= xx Then
                    scoreMatrix(i, j) = yy
                Else
                    scoreMatrix(i, j) = xx
                End If

            Next
        Next
        Dim bt1() As Byte = New Byte((l1 + l2)) {}
        Dim bt2() As Byte = New Byte((l1 + l2)) {}
        Dim bq1() As Byte = New Byte((l1 + l2)) {}
        Dim bq2() As Byte = New Byte((l1 + l2)) {}

        maxS = 0
        For i = 1 To l1
            For j = 1 To l2
                If maxS < scoreMatrix(i, j) Then
                    maxS = scoreMatrix(i, j)
                    m = i
                    n = j
                End If
            Next
        Next

        Dim temp, temp1, temp2, tempq1, tempq2 As String

        i = m
        j = n

        bt1(0) = bs1(i - 1)
        bt2(0) = bs2(j - 1)
        bq1(0) = bsq1(i - 1)
        bq2(0) = bsq2(j - 1)

        ' The loop stores the letters of every cell it leaves, the end cell's among them, so it
        ' starts at slot 0.
        Dim itera, iter, iterq, iterq2 As Integer
        itera = 0
        iter = 0
        iterq = 0
        iterq2 = 0

        Do While scoreMatrix(i, j) > 0
            ' All three neighbours 0 ends the trace at the current cell, keeping only the columns
            ' stored so far.
            If scoreMatrix(i - 1, j - 1) = 0 And scoreMatrix(i - 1, j) = 0 And scoreMatrix(i, j - 1) = 0 Then
                Exit Do
            End If

            ' Prefers the diagonal on ties, then up; the stored letter is the one of the row or
            ' column being left.
            If scoreMatrix(i - 1, j - 1) >= scoreMatrix(i - 1, j) And scoreMatrix(i - 1, j - 1) >= scoreMatrix(i, j - 1) Then

                i -= 1
                j -= 1
                bt1(itera) = bs1(i)
                bt2(iter) = bs2(j)
                bq1(iterq) = bsq1(i)
                bq2(iterq2) = bsq2(j)
            ElseIf scoreMatrix(i - 1, j) >= scoreMatrix(i - 1, j - 1) And scoreMatrix(i - 1, j) >= scoreMatrix(i, j - 1) Then
                i -= 1
                bt1(itera) = bs1(i)
                bq1(iterq) = bsq1(i)

                bt2(iter) = 45
                bq2(iterq2) = 32
            Else
                j -= 1
                bt1(itera) = 45
                bq1(iterq) = 32
                bt2(iter) = bs2(j)
                bq2(iterq2) = bsq2(j)

            End If
            itera += 1
            iter += 1
            iterq += 1
            iterq2 += 1
        Loop

        Dim is1, is2 As Integer
        is1 = i
        is2 = j

        ReDim Preserve bt1(itera - 1)
        ReDim Preserve bt2(iter - 1)
        ReDim Preserve bq1(iterq - 1)
        ReDim Preserve bq2(iterq2 - 1)

        bt1 = ReverseByteArray(bt1)
        bt2 = ReverseByteArray(bt2)
        bq1 = ReverseByteArray(bq1)
        bq2 = ReverseByteArray(bq2)

        Dim s, u As Integer
        s = 0
        u = 0
        Dim bt3() As Byte

        ReDim bt3(itera - 1)
        For i = 0 To itera - 1
            If bt1(i) = bt2(i) Then   'match
                s += 1
                bt3(i) = 124
            ElseIf bt1(i) = 88 Or bt2(i) = 88 Then
                s += 1
                bt3(i) = 33
            Else
                u += 1
                bt3(i) = 46
            End If
        Next

        temp1 = Encoding.ASCII.GetString(bt1)
        temp2 = Encoding.ASCII.GetString(bt2)
        tempq1 = Encoding.ASCII.GetString(bq1)
        tempq2 = Encoding.ASCII.GetString(bq2)
        temp = Encoding.ASCII.GetString(bt3)

        If is2 > 0 Then
            temp2 = VBLeft(seq2, is2) & temp2
            tempq2 = VBstring(" ", is2) & tempq2
        End If

        If is1 > 0 Then
            temp1 = VBLeft(seq1, is1) & temp1
            tempq1 = VBstring(" ", is1) & tempq1
        End If

        If is1 > is2 Then
            Dim pad As String = VBstring(" ", is1 - is2)
            temp2 = pad & temp2
            tempq2 = pad & tempq2
        End If

        If is1 < is2 Then
            Dim pad As String = VBstring(" ", is2 - is1)
            temp1 = pad & temp1
            tempq1 = pad & tempq1
        End If

        If temp.Length < temp1.Length Then
            temp = VBstring(" ", temp1.Length - temp.Length) & temp
        End If

        If n < l2 Then
            temp2 = temp2 & VBRight(seq2, l2 - n)
            tempq2 = tempq2 & VBstring(" ", l2 - n)
        End If

        If m < l1 Then
            temp1 = temp1 & VBRight(seq1, l1 - m)
            tempq1 = tempq1 & VBstring(" ", l1 - m)

        End If

        If temp1.Length > temp2.Length Then
            temp2 = temp2 & VBstring(" ", temp1.Length - temp2.Length)
        End If

        If temp1.Length < temp2.Length Then
            temp1 = temp1 & VBstring(" ", temp2.Length - temp1.Length)
            tempq1 = tempq1 & VBstring(" ", temp2.Length - temp1.Length)
        End If

        If temp.Length < temp1.Length Then
            temp = temp & VBstring(" ", temp1.Length - temp.Length)
        End If
        PairwiseAlignmentResult.aligns = temp
        PairwiseAlignmentResult.match = s
        PairwiseAlignmentResult.mismatch = u
        PairwiseAlignmentResult.seq1 = temp1
        PairwiseAlignmentResult.qual1 = tempq1
        PairwiseAlignmentResult.qual2 = tempq2
        PairwiseAlignmentResult.seq2 = temp2
        PairwiseAlignmentResult.alignLength = itera
        PairwiseAlignmentResult.score = maxS

        Return PairwiseAlignmentResult

    End Function

    ''' <summary>
    ''' seq2 "ACGTAC" with L 3 and step 1 gives the words ACG, CGT, GTA, TAC; seq1 "TTACGTT"
    ''' contains ACG and CGT, so th 2 is reached and True returned. With L longer than seq2 no word
    ''' is tried and the result is False.
    ''' </summary>
    Public Function PairwiseWordSearch(ByRef seq1 As String, ByRef seq2 As String, ByVal L As Integer, Optional ByVal th As Integer = 2, _
                                       Optional ByVal stepLength As Integer = 1) As Boolean
        'seq2 ist die Referenz, L ist die Wortlaenge
        'th: Anzahl Woerter, die in seq1 gefunden werden muessen

        Dim ll1 As Integer = seq1.Length
        Dim ll2 As Integer = seq2.Length
        Dim i, c As Integer
        Dim ss As String
        Dim max3 As Integer = ll2 - L + 1

        c = 0

        For i = 1 To max3 Step stepLength
            ss = Mid(seq2, i, L)
            If seq1.IndexOf(ss) >= 0 Then
                c += 1
            End If
            If c >= th Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Same test with byte comparison: each seq2 word counts once if it occurs at any position of
    ''' seq1, and the loop ends as soon as the count reaches th.
    ''' </summary>
    Public Function PairwiseWordSearch2(ByRef seq1 As String, ByRef seq2 As String, ByVal L As Integer, Optional ByVal th As Integer = 2, _
                                        Optional ByVal stepLength As Integer = 1) As Boolean
        'seq2 ist die Referenz, L ist die Wortlaenge
        'th: Anzahl Woerter, die in seq1 gefunden werden muessen

        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim maxx3 As Integer = l2 - L
        Dim i, j, k, c As Integer
        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)

        c = 0

        For i = 0 To maxx3 Step stepLength
            For j = 0 To l1 - L
                Dim zz As Boolean = False
                For k = 0 To L - 1
                    If c2(i + k) <> c1(j + k) Then
                        zz = True
                        Exit For
                    End If
                Next
                If Not zz Then
                    c += 1
                    Exit For
                End If
            Next
            If c = th Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' An X on either side matches any letter, so a word with X can match in several places; each
    ''' seq2 word still counts once.
    ''' </summary>
    Public Function PairwiseWordSearch2X(ByRef seq1 As String, ByRef seq2 As String, ByVal L As Integer, Optional ByVal th As Integer = 2, _
                                        Optional ByVal stepLength As Integer = 1) As Boolean
        'wie PairwiseWordSearch2, aber 'X' gilt als Treffer

        Dim l1 As Integer = seq1.Length
        Dim l2 As Integer = seq2.Length
        Dim maxx3 As Integer = l2 - L
        Dim i, j, k, c As Integer
        Dim c1() As Byte = Encoding.ASCII.GetBytes(seq1)
        Dim c2() As Byte = Encoding.ASCII.GetBytes(seq2)

        c = 0

        For i = 0 To maxx3 Step stepLength

            For j = 0 To l1 - L
                Dim zz As Boolean = False
                For k = 0 To L - 1
                    If c2(i + k) <> c1(j + k) AndAlso Not c2(i + k) = 88 And Not c1(j + k) = 88 Then
                        zz = True
                        Exit For
                    End If
                Next
                If Not zz Then
                    c += 1
                    Exit For
                End If
            Next
            If c = th Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Walks the two padded strings column by column and returns False at the first column where
    ''' seq1 has a printable character and seq2 a space or control character: seq1 " ACGT" over seq2
    ''' "ACGT " fails at column 4. seq2 must be at least as long as seq1, as the padded alignment
    ''' results are.
    ''' </summary>
    Public Function IsSeq1inSeq2(ByVal a As AlignmentResultStru) As Boolean

        'returns true, if seq1 is entirely covered by the nucleotides of seq2

        Dim b(), c() As Byte
        b = Encoding.ASCII.GetBytes(a.seq1)
        c = Encoding.ASCII.GetBytes(a.seq2)

        Dim imax As Integer = b.GetUpperBound(0)
        Dim i As Integer
        Dim io As Boolean = True

        For i = 0 To imax
            If b(i) > Asc(" "c) And c(i) <= Asc(" "c) Then
                io = False
                Exit For
            End If

        Next

        Return io

    End Function

    ''' <summary>
    ''' T is not listed, so it falls under other and gives 0 like U; lowercase letters also give 0.
    ''' "CAG" gives 16 + 8 + 3 = 27, the same as Codon2ID, and up to 16 letters fit in the UInt32
    ''' result.
    ''' </summary>
    Public Function Position2Index_32(ByRef b() As Byte, ByVal start As Integer, ByVal length As Integer) As UInt32

        'returns the segment b(start .. start+length-1) as a base-4 number (U/other=0, C=1, A=2, G=3)

        Dim i, j As Integer
        Dim s As UInt32 = 0
        Dim digit As Integer
        j = start + length - 1

        For i = start To j
            Select Case b(i)
                Case Asc("U"c)
                    digit = 0
                Case Asc("C"c)
                    digit = 1
                Case Asc("A"c)
                    digit = 2
                Case Asc("G"c)
                    digit = 3
                Case Else
                    digit = 0
            End Select

            s += digit * 4 ^ (j - i)

        Next

        Return s

    End Function

    ''' <summary>
    ''' Same coding as Position2Index_32 with a UInt64 result for longer segments.
    ''' </summary>
    Public Function Position2Index_64(ByRef b() As Byte, ByVal start As Integer, ByVal length As Integer) As UInt64

        Dim i, j As Integer
        Dim s As UInt64 = 0
        Dim digit As Integer
        j = start + length - 1

        For i = start To j
            Select Case b(i)
                Case Asc("U"c)
                    digit = 0
                Case Asc("C"c)
                    digit = 1
                Case Asc("A"c)
                    digit = 2
                Case Asc("G"c)
                    digit = 3
                Case Else
                    digit = 0
            End Select

            s += digit * 4 ^ (j - i)

        Next

        Return s

    End Function

    Public Structure FANSeResultStru
        Dim name As String
        Dim seq As String
        Dim rev As Boolean
        Dim refname As String
        Dim err As Integer
        Dim pos As Integer
    End Structure

    ''' <summary>
    ''' Reads two-line records until the end of the file, which must hold at least one record.
    ''' Capacity starts at 10,000,001 and doubles when full, and the result is trimmed to the
    ''' records read.
    ''' </summary>
    Public Function ReadFANSeResult(ByVal filename As String) As FANSeResultStru()

        Dim imax As Integer = 10000000

        Dim fseresult(imax) As FANSeResultStru
        Dim i As Integer
        Dim s2 As String
        Dim s() As String, s1 As String

        Dim fs As New FileStream(filename, FileMode.Open)
        Dim sr As New StreamReader(fs)

        i = 0
        Do
            s1 = sr.ReadLine
            s2 = sr.ReadLine
            s = s1.Split(vbTab)
            fseresult(i).name = s(0)
            fseresult(i).seq = s(1)
            s = s2.Split(vbTab)
            If s(0) = "F" Then
                fseresult(i).rev = False
            Else
                fseresult(i).rev = True
            End If
            fseresult(i).err = Val(s(2))
            fseresult(i).refname = s(1)
            fseresult(i).pos = Val(s(3))
            i += 1
            ' Doubling happens when i reaches the bound, so slot i exists for the next record.
            If i = imax Then
                imax *= 2
                ReDim Preserve fseresult(imax)

            End If

        Loop While Not sr.EndOfStream
        sr.Close()

        ReDim Preserve fseresult(i - 1)
        Return fseresult

    End Function

    Public Structure FANSe3resultStru
        Dim name As String
        Dim seq As String
        Dim rev As Boolean
        Dim refname As String
        Dim err As Integer
        Dim pos As Integer
        Dim times As Integer
        Dim align As String
    End Structure

    Public Function ReadFANSe3result(ByVal fn As String) As FANSe3resultStru()

        Dim imax As Integer = 10000000
        Dim fseresult(imax) As FANSe3resultStru
        Dim i, imaxNow As Integer
        Dim s2 As String
        Dim s() As String, s1 As String

        Dim fs As New FileStream(fn, FileMode.Open)
        Dim sr As New StreamReader(fs)

        i = 0
        Do
            s1 = sr.ReadLine
            s2 = sr.ReadLine
            s = s1.Split(vbTab)
            imaxNow = s.GetUpperBound(0)
            fseresult(i).name = s(0)
            fseresult(i).seq = s(1)
            ' imaxNow > 1 means a third field exists.
            If imaxNow > 1 Then fseresult(i).align = s(2)
            s = s2.Split(vbTab)
            imaxNow = s.GetUpperBound(0)
            If s(0) = "F" Then
                fseresult(i).rev = False
            Else
                fseresult(i).rev = True
            End If
            fseresult(i).err = Val(s(2))
            fseresult(i).refname = s(1)
            fseresult(i).pos = Val(s(3))
            If imaxNow > 3 Then fseresult(i).times = Val(s(4))
            i += 1
            If i = imax Then
                imax *= 2
                ReDim Preserve fseresult(imax)

            End If

        Loop While Not sr.EndOfStream
        sr.Close()

        ReDim Preserve fseresult(i - 1)
        Return fseresult

    End Function

    ''' <summary>
    ''' AscW 70 is 'F'; any other first character sets rev.
    ''' </summary>
    Public Function ReadOneFANSeResult(ByVal t1 As String, ByVal t2 As String) As FANSeResultStru

        Dim s() As String

        s = t1.Split(vbTab)
        ReadOneFANSeResult.name = s(0)
        ReadOneFANSeResult.seq = s(1)
        s = t2.Split(vbTab)
        If AscW(s(0)) = 70 Then
            ReadOneFANSeResult.rev = False
        Else
            ReadOneFANSeResult.rev = True
        End If
        ReadOneFANSeResult.refname = s(1)
        ReadOneFANSeResult.err = Val(s(2))
        ReadOneFANSeResult.pos = Val(s(3))

    End Function

    Public Function ReadOneFANSeResult(ByRef sr As StreamReader) As FANSeResultStru

        Dim s1 As String = sr.ReadLine
        Dim s2 As String = sr.ReadLine
        Dim s() As String

        s = s1.Split(vbTab)
        ReadOneFANSeResult.name = s(0)
        ReadOneFANSeResult.seq = s(1)
        s = s2.Split(vbTab)
        If AscW(s(0)) = 70 Then
            ReadOneFANSeResult.rev = False
        Else
            ReadOneFANSeResult.rev = True
        End If
        ReadOneFANSeResult.refname = s(1)
        If s.GetUpperBound(0) = 1 Then
            s2 = sr.ReadLine
            s = s2.Split(vbTab)
            ReadOneFANSeResult.err = Val(s(1))
            ReadOneFANSeResult.pos = Val(s(2))
        Else
            ReadOneFANSeResult.err = Val(s(2))
            ReadOneFANSeResult.pos = Val(s(3))
        End If

    End Function


    ''' <summary>
    ''' Inverse of ReadOneFANSeResult for two-line records: rev writes R, otherwise F, with CRLF
    ''' line ends.
    ''' </summary>
    Public Function GenerateFANSeRecord(ByRef f As FANSeResultStru) As String

        Dim s As String = f.name & vbTab & f.seq & vbCrLf
        If f.rev Then
            s &= "R"
        Else
            s &= "F"
        End If
        s &= vbTab & f.refname & vbTab & f.err & vbTab & f.pos.ToString & vbCrLf

        Return s

    End Function

    ''' <summary>
    ''' FileMode.Create replaces any existing file; records are written in array order.
    ''' </summary>
    Public Sub WriteFANSeArray(ByRef fanse() As FANSeResultStru, ByRef fn As String)
        'write array of FANSeResult to disk

        Dim i, imax As Integer
        imax = fanse.GetUpperBound(0)
        Dim fs As FileStream = New FileStream(fn, FileMode.Create)
        Dim sw As StreamWriter = New StreamWriter(fs)

        For i = 0 To imax
            sw.Write(GenerateFANSeRecord(fanse(i)))
        Next
        sw.Close()
        fs.Close()

    End Sub

    ''' <summary>
    ''' Halves the window while it holds at least five entries, then scans the rest linearly, so the
    ''' array must be sorted by name, as SortRefFlat leaves it. The bounds move to the midpoint
    ''' itself, never past it, so a match stays inside; "" means no equal name.
    ''' </summary>
    Public Function NM2GeneNamewithRefFlat(ByRef NM As String, ByRef refflat() As UCSCrefFlatFormat) As String

        'based on NM number, get the gene name or symbol
        'refflat has to be sorted by name
        Dim imax As Integer = refflat.GetUpperBound(0)
        Dim i, ibegin, iend As Integer

        ibegin = 0
        iend = imax
        Do
            ' The division gives a Double that is rounded to Integer with banker's rounding: 0 and
            ' 9 give 4.5, stored as 4.
            i = (ibegin + iend) / 2
            If NM > refflat(i).name Then
                ibegin = i
            Else
                iend = i
            End If
        Loop While iend - ibegin >= 4

        For i = ibegin To iend
            If NM = refflat(i).name Then
                Return refflat(i).geneName
            End If
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Guesses a file's format from at most its first 10,000 bytes: fixed compressed-file
    ''' signatures, then a "#FQB" header, then a byte histogram for FQC, then the first four lines
    ''' for FASTQ, FASTA, NUC (bases only) or NAMENUC (name TAB bases), falling back to UNKNOWN. The
    ''' FQB branch also sets the module's FQB fields, so code that reads FQB must call this first.
    ''' </summary>
    Public Function JudgeSeqFormat(ByVal fn As String) As String

        Dim fs As FileStream
        Dim sr As StreamReader
        Dim yes As Boolean
        Dim b() As Byte
        Dim c(255) As Integer
        Dim fi As New FileInfo(fn)
        Dim i, j, k, l, sLength As Integer
        Dim fLength As ULong = fi.Length

        If fLength < 10000 Then sLength = fLength Else sLength = 10000

        fs = New FileStream(fn, FileMode.Open)
        Dim br As BinaryReader = New BinaryReader(fs)

        b = br.ReadBytes(sLength)
        br.Close()
        fs.Close()

        If b(0) = 4 And b(1) = 3 And b(2) = 75 And b(4) = 80 Then
            Return "ZIP"
        ElseIf b(0) = 80 And b(1) = 75 And b(2) = 3 And b(3) = 4 Then
            Return "ZIP"
        ElseIf b(0) = 55 And b(1) = 122 And b(2) = 188 And b(3) = 175 And b(4) = 39 And b(5) = 28 And b(6) = 0 And b(7) = 4 Then
            Return "7Z"
        ElseIf b(0) = 31 And b(1) = 139 And b(2) <= 8 And b(3) < 32 Then
            Return "GZIP"

            'FQB format determination
        ElseIf Encoding.ASCII.GetString(b, 0, 4) = "#FQB" Then
            ' lenbyte records whether maxlen fits in one byte.
            FQB.maxlen = BitConverter.ToUInt16(b, 4)

            If FQB.maxlen <= 255 Then
                FQB.lenbyte = 1
            Else
                FQB.lenbyte = 2
            End If

            Return "FQB"

        End If

        ' Counts how often each byte value occurs in the sample.
        For j = 0 To sLength - 1
            c(b(j)) += 1
        Next

        i = 0
        k = 0
        l = 0

        For j = 0 To 31
            '小于32的区段，除去10-换行符，13-回车符
            i += c(j)
        Next
        ' i counts control bytes other than LF and CR.
        i = i - c(10) - c(13)

        For j = 248 To 255
            '248-255的区段
            k += c(j)
        Next

        For j = 128 To 247
            '128-247的区段
            l += c(j)
        Next

        ' Control-free data without bytes 248 to 255 but with some bytes from 128 to 247 is
        ' reported as FQC.
        If i = 0 And k = 0 And l > 0 Then
            'condition 1: no control characters
            'condition 2: no values 248-255
            'condition 3: values 128-247 present
            Return "FQC"

        End If

        Dim fLines(4) As String

        fs = New FileStream(fn, FileMode.Open)
        sr = New StreamReader(fs)

        For j = 1 To 4
            fLines(j) = sr.ReadLine
        Next
        sr.Close()
        fs.Close()

        If k = 0 And l = 0 Then
            'plain text
            If b(0) = 64 AndAlso fLines(3)(0) = "+" Then
                Return "FASTQ"
            ElseIf b(0) = 62 Then
                Return "FASTA"
            End If

        End If

        '或者只有碱基，或者名字加碱基
        yes = True

        For j = 1 To 4

            If j > 1 And IsNothing(fLines(j)) Then
                Exit For
            End If

            yes = AreAllATGC(fLines(j))

            If Not yes Then Exit For

        Next

        If yes Then
            Return "NUC"
        End If

        Dim ss() As String
        yes = True
        ' NAMENUC when each present line has a tab and its second field holds only ACGTNX.
        For j = 1 To 4

            If j > 1 And IsNothing(fLines(j)) Then
                Exit For
            End If

            ss = fLines(j).Split(vbTab)

            If ss.GetUpperBound(0) < 1 Then
                yes = False
                Exit For
            Else
                yes = AreAllATGC(ss(1))
            End If

            If Not yes Then Exit For

        Next

        If yes Then
            Return "NAMENUC"
        End If

        Return "UNKNOWN"

    End Function

    ''' <summary>
    ''' True when every character, uppercased, is A, C, G, T, N or X: "acgn" passes, "ACGU" does
    ''' not, and an empty string gives True.
    ''' </summary>
    Public Function AreAllATGC(ByRef s As String) As Boolean

        Dim b() As Byte
        Dim j As Integer

        b = Encoding.ASCII.GetBytes(s.ToUpper)
        AreAllATGC = True

        For j = 0 To b.GetUpperBound(0)
            If b(j) <> Asc("A") And b(j) <> Asc("C") And b(j) <> Asc("G") And b(j) <> Asc("T") And b(j) <> Asc("N") And b(j) <> Asc("X") Then
                'if there is a symbol different than ACGTNX, whole thing is false

                AreAllATGC = False
                Exit For

            End If
        Next

    End Function

    ''' <summary>
    ''' Rebuilds a two-line FANSe file from three inputs: fna holds 14-byte binary entries (read
    ''' number, strand character, error count, position), fnb one reference line per entry, and
    ''' fnfastq the reads. For each entry it reads forward through the FASTQ until its 1-based
    ''' record count equals the read number and writes that record's sequence. Entries must come in
    ''' ascending read order, as CompressFANSe2 leaves them, because the FASTQ is only read forward.
    ''' </summary>
    Public Sub DecompressFANSe2(ByVal fna As String, ByVal fnb As String, ByVal fnfastq As String)

        Dim fsa As New FileStream(fna, FileMode.Open)
        Dim fsb As New FileStream(fnb, FileMode.Open)
        Dim fsfastq As New FileStream(fnfastq, FileMode.Open)

        Dim fs As New FileStream(GetFileNameWithPathWOExt(fna) & ".fanse2", FileMode.Create)
        Dim br1 As New BinaryReader(fsa)
        Dim sr1 As New StreamReader(fsb)
        Dim sr2 As New StreamReader(fsfastq)
        Dim sw As New StreamWriter(fs)

        Dim a, a2 As UInt32
        Dim b, c As Byte
        Dim s As String
        Dim fastq(4) As String
        Dim i, imax, j, k, d As UInt64

        ' The entry count is the fna size divided by 14, remainder dropped.
        imax = Microsoft.VisualBasic.FileIO.FileSystem.GetFileInfo(fna).Length \ 14

        Console.WriteLine(imax.ToString & " mapped reads detected.")

        '14 = 4+1+1+8
        k = 0
        j = 0

        For i = 1 To imax

            a = br1.ReadUInt32()
            c = br1.ReadByte()
            b = br1.ReadByte()
            a2 = br1.ReadUInt64()
            s = sr1.ReadLine

            k += 1
            Do
                ' j counts FASTQ records read so far across all entries.
                j += 1
                For d = 1 To 4
                    fastq(d) = sr2.ReadLine
                    ' An empty FASTQ line aborts by jumping to Aborted, so every stream is still
                    ' closed.
                    If Len(fastq(d)) = 0 Then
                        Console.WriteLine("Empty line detected. Aborting. " & k.ToString & " reads processed.")
                        GoTo Aborted

                    End If
                Next
            Loop Until j = a

            sw.Write(a)
            sw.WriteLine(vbTab & fastq(2))
            sw.Write(Chr(c) & vbTab & s & vbTab & b.ToString & vbTab)
            sw.WriteLine(a2)

        Next

        Console.WriteLine("No problem. " & k.ToString & " reads processed.")

Aborted:
        br1.Close()
        sr1.Close()
        sr2.Close()
        sw.Close()
        fsa.Close()
        fsb.Close()
        fsfastq.Close()
        fs.Close()

    End Sub

    ''' <summary>
    ''' Sorts a FANSe file in place by its leading read number, then splits each two-line record
    ''' into a 14-byte entry in the .f2la file (read number, strand character, error count,
    ''' position) and the reference field as a text line in the .f2lb file, the inputs
    ''' DecompressFANSe2 expects. Reading stops at an empty line or the end of the file.
    ''' </summary>
    Public Sub CompressFANSe2(ByVal fnfanse As String)

        Dim fs As FileStream, fsa As FileStream, fsb As FileStream
        Dim sr As StreamReader
        Dim batchSize, j As Integer
        Dim name, seq As String
        Dim a As UInt32
        Dim p As UInt64
        Dim c, b As Byte
        Dim availableMemory As Long

        availableMemory = My.Computer.Info.AvailablePhysicalMemory
        ' On 64-bit the batch is 2000 records per MB of available memory, capped at 16,000,000,000
        ' bytes: Int(16e9 / 1048576) = 15258 MB gives 30,516,000 records; 32-bit always uses
        ' 3,000,000.
        If availableMemory > 16000000000 Then availableMemory = 16000000000
        'cap at 16GB

        Dim bits As Integer = Runtime.InteropServices.Marshal.SizeOf(IntPtr.Zero) * 8
        ' Pointer size in bytes times 8 gives the process bitness.
        If bits = 32 Then batchSize = 3000000
        If bits = 64 Then batchSize = Int(availableMemory / (1024 ^ 2)) * 2000

        Console.WriteLine("Available memory: " & Int(availableMemory / (1024 ^ 2)).ToString & "MB")
        Console.WriteLine("System: " & bits.ToString & "-bit")
        Console.WriteLine("Batchsize = " & batchSize.ToString)

        SortFANSeResult(fnfanse, batchSize)

        j = 0
        fs = New FileStream(fnfanse, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)
        fsa = New FileStream(GetFileNameWithPathWOExt(fnfanse) & ".f2la", FileMode.Create)
        Dim bw As BinaryWriter = New BinaryWriter(fsa)

        fsb = New FileStream(GetFileNameWithPathWOExt(fnfanse) & ".f2lb", FileMode.Create)
        Dim sw As StreamWriter = New StreamWriter(fsb)

        Do
            name = sr.ReadLine
            If name.Length = 0 Then Exit Do

            a = Val(name.Split(vbTab)(0))

            seq = sr.ReadLine
            If seq.Length = 0 Then Exit Do
            Dim parts() As String = seq.Split(vbTab)
            ' Only the first character of the strand field is kept.
            c = Asc(parts(0))
            seq = parts(1)
            b = Val(parts(2))
            p = Val(parts(3))

            sw.WriteLine(seq)
            bw.Write(a)
            bw.Write(c)
            bw.Write(b)
            bw.Write(p)

            j += 1
        Loop Until sr.EndOfStream

        sr.Close()
        bw.Close()
        sw.Close()
        fs.Close()
        fsa.Close()
        fsb.Close()

    End Sub

    Public Sub SortFANSeResult(ByVal fn As String, ByVal batchSize As Integer)

        Dim i As Integer, j As Integer

        Dim fs As New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim sr As New StreamReader(fs)
        Dim s1, s2 As String
        Dim imax, i1 As UInt32
        imax = 10000000
        Dim arrayPosition(imax) As UInt32

        i1 = 0
        Console.WriteLine("Sorting FANSe2...")
        Do While Not sr.EndOfStream
            s1 = sr.ReadLine

            s2 = sr.ReadLine
            ' Counting stops at the first empty line, so records after it are left out of the
            ' sorted file.
            If s1.Length = 0 Or s2.Length = 0 Then Exit Do

            'the read IDs of the whole file are loaded into memory first
            arrayPosition(i1) = Val(s1)
            i1 += 1
            ' Capacity doubles until one billion, then grows by 50,000,000 at a time.
            If i1 >= imax Then

                If imax < 1000000000 Then

                    imax *= 2
                Else
                    imax += 50000000
                End If

                ReDim Preserve arrayPosition(imax)

            End If

        Loop
        sr.Close()
        fs.Close()

        Console.WriteLine(i1.ToString & " read names loaded.")

        ReDim Preserve arrayPosition(i1 - 1)
        Dim arrayName(i1 - 1) As UInt32
        Dim arrayID(i1 - 1) As UInt32
        ' arrayName starts as the identity and, after the sort, holds the original record index
        ' for each rank.
        For i = 0 To i1 - 1
            arrayName(i) = i
            '排序序列
        Next
        imax = i1 - 1

        Array.Sort(arrayPosition, arrayName)
        For i = 0 To imax
            ' arrayID inverts that: record k has rank arrayID(k).
            arrayID(arrayName(i)) = i
        Next
        Console.WriteLine("Name sorted.")

        Dim fse() As Boolean
        ReDim fse(imax)

        Dim arrayString(batchSize) As String

        Dim n1, istart, iend, k As Integer
        Dim sortedFile As String
        ' Batch count rounded up: 25,000 records with batchSize 10,000 give 3 batches covering
        ' ranks 0-9999, 10000-19999 and 20000-24999, and the input is read 3 more times.
        If i1 Mod batchSize > 0 Then
            n1 = Int(i1 / batchSize) + 1
        Else
            n1 = i1 / batchSize
        End If
        Console.WriteLine(n1.ToString & " batches.")
        sortedFile = GetFileNameWithPathWOExt(fn) & "-sorted.fanse"

        Dim fssort As New FileStream(sortedFile, FileMode.Create)
        Dim swsort As New StreamWriter(fssort)

        'sorted write; the file is read once per batch, each batch collects its records in sorted order.
        For i = 1 To n1

            k = 0
            istart = (i - 1) * batchSize
            iend = i * batchSize - 1
            If iend > imax Then iend = imax
            fs = New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(fs)

            ' fse marks, by original index, the records whose ranks fall in this batch.
            Array.Clear(fse, 0, imax + 1)
            For j = istart To iend
                fse(arrayName(j)) = True
            Next

            Array.Clear(arrayString, 0, batchSize)
            Do While Not sr.EndOfStream
                s1 = sr.ReadLine

                s2 = sr.ReadLine
                If s1.Length = 0 Or s2.Length = 0 Then Exit Do

                ' k is the record's position in the file, so arrayID(k) - istart is its slot
                ' within the batch.
                If fse(k) Then arrayString(arrayID(k) - istart) = s1 & vbCrLf & s2
                k += 1
            Loop
            sr.Close()
            fs.Close()
            Console.WriteLine("Batch #" & i.ToString & "/" & n1.ToString & " finished.")

            For j = 0 To iend - istart
                swsort.WriteLine(arrayString(j))
            Next

        Next
        swsort.Close()
        fssort.Close()

        Console.WriteLine("Sorting finish.")
        '重命名排序出来的文件
        System.IO.File.Delete(fn)
        ' The input was deleted on the line before, so the sorted file takes over its name.
        FileSystem.Rename(sortedFile, fn)

    End Sub

    Public Sub SortFANSeResultPosition(ByVal fn As String, ByVal batchSize As Integer)

        Dim i As Integer, j As Integer, k As Integer
        Dim fs As FileStream, fsb As FileStream
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim s1, s2, fname As String
        Dim parts() As String
        Dim imax, i1 As UInt32
        Dim n1, istart, iend As Integer
        Dim sortedFile As String

        fs = New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(fs)

        imax = 10000000
        Dim arrayPosition(imax) As UInt32

        i1 = 0
        fname = GetFileNameWithoutPath(fn)
        Console.WriteLine("Sorting FANSe2: " & fname)

        Do While Not sr.EndOfStream

            s1 = sr.ReadLine

            s2 = sr.ReadLine
            parts = s2.Split(vbTab)
            If s1.Length = 0 Or s2.Length = 0 Then Exit Do

            'the mapping positions of the whole file are loaded into memory first
            arrayPosition(i1) = Val(parts(3))
            i1 += 1
            If i1 >= imax Then

                If imax < 1000000000 Then

                    imax *= 2
                Else
                    imax += 50000000
                End If

                ReDim Preserve arrayPosition(imax)

            End If

        Loop
        sr.Close()
        fs.Close()

        Console.WriteLine(fname & ": " & i1.ToString & " read positions loaded.")

        ReDim Preserve arrayPosition(i1 - 1)
        Dim arrayName(i1 - 1) As UInt32
        Dim arrayID(i1 - 1) As UInt32
        For i = 0 To i1 - 1
            arrayName(i) = i
            '排序序列
        Next
        imax = i1 - 1

        ' As in SortFANSeResult, arrayName becomes rank to original index and arrayID its inverse.
        Array.Sort(arrayPosition, arrayName)
        For i = 0 To imax
            arrayID(arrayName(i)) = i
        Next
        Console.WriteLine(fname & ": positions sorted.")

        Dim fse() As Boolean
        ReDim fse(imax)

        Dim arrayString(batchSize) As String

        If i1 Mod batchSize > 0 Then
            n1 = Int(i1 / batchSize) + 1
        Else
            n1 = i1 / batchSize
        End If
        Console.WriteLine(n1.ToString & " batches.")
        sortedFile = GetFileNameWithPathWOExt(fn) & "-sorted.fanse"

        fsb = New FileStream(sortedFile, FileMode.Create)
        sw = New StreamWriter(fsb)

        'sorted write; the file is read once per batch, each batch collects its records in sorted order.
        For i = 1 To n1

            k = 0
            istart = (i - 1) * batchSize
            iend = i * batchSize - 1
            If iend > imax Then iend = imax
            fs = New FileStream(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(fs)

            Array.Clear(fse, 0, imax + 1)
            For j = istart To iend
                fse(arrayName(j)) = True
            Next

            Array.Clear(arrayString, 0, batchSize)
            Do While Not sr.EndOfStream
                s1 = sr.ReadLine

                s2 = sr.ReadLine
                If s1.Length = 0 Or s2.Length = 0 Then Exit Do

                ' Only records of this batch are stored, placed by rank; k still advances for
                ' every record.
                If fse(k) Then arrayString(arrayID(k) - istart) = s1 & vbCrLf & s2
                k += 1
            Loop
            sr.Close()
            fs.Close()
            Console.WriteLine("Batch #" & i.ToString & "/" & n1.ToString & " finished.")

            For j = 0 To iend - istart
                sw.WriteLine(arrayString(j))
            Next

        Next
        sw.Close()
        fsb.Close()

        Console.WriteLine(fname & ": Sorting finish.")
        '重命名排序出来的文件
        System.IO.File.Delete(fn)
        FileSystem.Rename(sortedFile, fn)

    End Sub

End Module
