' Stand-in for SQL Server (stubs/, not part of the library). It listens on 127.0.0.1, speaks
' enough TDS 7.4 for Mono's System.Data.SqlClient (prelogin without encryption, SQL logins, SQL
' batches, sp_executesql, bulk load, browse-mode key information) and keeps each database (the
' login's Initial Catalog) in a SQLite file of a data folder, where SqlEngine runs the T-SQL.
Public Class TdsServer
    Inherits LoopbackServer
    Private Const PacketSize As Integer = 4096
    Public ReadOnly Engine As SqlEngine

    Public Sub New(ByVal xPort As Integer, ByVal xDataFolder As String)
        MyBase.New(xPort)
        Engine = New SqlEngine(xDataFolder)
    End Sub

    Protected Overrides Sub Serve(ByVal xClient As TcpClient)
        Dim xSession As New Session()
        Try
            Using xClient
                Dim xStream As NetworkStream = xClient.GetStream()
                Do
                    Dim xType As Byte
                    Dim xData As Byte() = ReadMessage(xStream, xType)
                    If xData Is Nothing Then Exit Do
                    Dim w As New TdsWriter()
                    Select Case xType
                        Case &H12 : PreLogin(w)
                        Case &H10 : Login(xData, xSession, w)
                        Case &H1 : Batch(xData, xSession, w)
                        Case &H3 : Rpc(xData, xSession, w)
                        Case &H7 : BulkLoad(xData, xSession, w)
                        Case &H6 : w.Done(&HFD, &H20, 0, 0)
                        Case Else : w.Done(&HFD, 0, 0, 0)
                    End Select
                    SendMessage(xStream, w.ToArray())
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.ToString())
        End Try
    End Sub

    Private Shared Function ReadExact(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim xRead As Integer = 0
        While xRead < n
            Dim k As Integer = s.Read(b, xRead, n - xRead)
            If k = 0 Then Return Nothing
            xRead += k
        End While
        Return b
    End Function

    ''' <summary>Reads the packets of one message and returns its payload.</summary>
    Private Shared Function ReadMessage(ByVal s As Stream, ByRef xType As Byte) As Byte()
        Dim xBody As New MemoryStream()
        Do
            Dim h As Byte() = ReadExact(s, 8)
            If h Is Nothing Then Return Nothing
            xType = h(0)
            Dim xLength As Integer = h(2) * 256 + h(3)
            Dim xPart As Byte() = ReadExact(s, xLength - 8)
            If xPart Is Nothing Then Return Nothing
            xBody.Write(xPart, 0, xPart.Length)
            If (h(1) And 1) = 1 Then Exit Do
        Loop
        Return xBody.ToArray()
    End Function

    ''' <summary>Sends a tabular result (type 4), split into packets.</summary>
    Private Shared Sub SendMessage(ByVal s As Stream, ByVal xPayload As Byte())
        Dim xOffset As Integer = 0
        Dim xId As Byte = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, xPayload.Length - xOffset)
            Dim xLast As Boolean = xOffset + n >= xPayload.Length
            Dim h As Byte() = {4, CByte(If(xLast, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, xId, 0}
            s.Write(h, 0, 8)
            s.Write(xPayload, xOffset, n)
            xOffset += n
            xId = CByte((xId + 1) And &HFF)
            If xLast Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Shared Sub PreLogin(ByVal w As TdsWriter)
        ' Options: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator.
        Dim xOptions As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim xOffset As Integer = xOptions.Length * 5 + 1
        For i As Integer = 0 To xOptions.Length - 1
            w.Bytes(CByte(i), CByte(xOffset >> 8), CByte(xOffset And &HFF), 0, CByte(xOptions(i).Length))
            xOffset += xOptions(i).Length
        Next
        w.Bytes(&HFF)
        For Each xOption In xOptions
            w.Bytes(xOption)
        Next
    End Sub

    Private Sub Login(ByVal d As Byte(), ByVal xSession As Session, ByVal w As TdsWriter)
        ' The login's user name and password are never read, so any SQL login is accepted here,
        ' unlike SQL Server, which checks the credentials and refuses the connection when they do
        ' not match.
        Dim xDatabase As String = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        If xDatabase = "" Then xDatabase = "master"
        xSession.Connection = Engine.Open(xDatabase)
        w.EnvChange(1, xDatabase, "master")
        w.Bytes(&HE3) : w.Word16(8) : w.Bytes(7, 5) : w.Bytes(TdsWriter.Collation) : w.Bytes(0)
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        Dim xName As String = "SQL Server stand-in"
        w.Bytes(&HAD) : w.Word16(1 + 4 + 1 + xName.Length * 2 + 4)
        w.Bytes(1, &H74, 0, 0, 4) : w.BVarChar(xName) : w.Bytes(11, 0, 0, 0)
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Batch(ByVal d As Byte(), ByVal xSession As Session, ByVal w As TdsWriter)
        Dim xSkip As Integer = BitConverter.ToInt32(d, 0)
        Dim xText As String = Encoding.Unicode.GetString(d, xSkip, d.Length - xSkip)
        Try
            Engine.Execute(xSession, xText, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), w, &HFD)
            w.Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>Runs sp_executesql: its first parameter is the statement, the second the
    ''' declarations, the rest the values.</summary>
    Private Sub Rpc(ByVal d As Byte(), ByVal xSession As Session, ByVal w As TdsWriter)
        Dim r As New TdsReader(d)
        r.Position = BitConverter.ToInt32(d, 0)
        Dim xNameLength As Integer = r.Word16()
        ' Only the procedure name or well-known ID is read past, and then dropped, so every RPC
        ' request runs as sp_executesql in this stub, while SQL Server calls whichever procedure
        ' the request names.
        If xNameLength = &HFFFF Then r.Word16() Else r.Chars(xNameLength)
        r.Word16()
        Dim xValues As New List(Of Object)
        Dim xParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Reading stops at the 0xFF or 0x80 batch separator, so only the first call of a batched
        ' RPC request runs here, whereas SQL Server runs each call in the batch.
        While r.Position < d.Length AndAlso d(r.Position) <> &HFF AndAlso d(r.Position) <> &H80
            Dim xName As String = r.Chars(r.Byte())
            ' The parameter status flags are skipped, so parameters marked OUTPUT get no
            ' RETURNVALUE token back, unlike SQL Server, which returns their values after the
            ' call.
            r.Byte()
            Dim xValue As Object = r.Value(r.TypeInfo())
            If xName = "" OrElse xValues.Count < 2 Then xValues.Add(xValue) Else xParams(xName) = xValue
        End While
        ' SET options inside sp_executesql last until it returns, as in SQL Server.
        Dim xFmtOnly As Boolean = xSession.FmtOnly
        Dim xBrowse As Boolean = xSession.Browse
        Try
            Engine.Execute(xSession, CStr(xValues(0)), xParams, w, &HFF)
            ' The RETURNSTATUS token always carries 0 here, whatever the statement did, where SQL
            ' Server sends the procedure's actual return value.
            w.Bytes(&H79) : w.Int(0)
            w.Done(&HFE, 0, 0, 0)
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&HFE, 2, 0, 0)
        Finally
            xSession.FmtOnly = xFmtOnly
            xSession.Browse = xBrowse
        End Try
    End Sub

    ''' <summary>The rows of an "insert bulk": COLMETADATA, ROW tokens, DONE.</summary>
    Private Sub BulkLoad(ByVal d As Byte(), ByVal xSession As Session, ByVal w As TdsWriter)
        Dim r As New TdsReader(d)
        Try
            If r.Byte() <> &H81 Then Throw New InvalidDataException("Bulk load without COLMETADATA")
            Dim xCount As Integer = r.Word16()
            Dim xTypes As New List(Of TdsType)
            Dim xNames As New List(Of String)
            For i As Integer = 1 To xCount
                r.Int() : r.Word16()
                xTypes.Add(r.TypeInfo())
                xNames.Add(r.Chars(r.Byte()))
            Next
            Dim xRows As New List(Of Object())
            While r.Position < d.Length AndAlso d(r.Position) = &HD1
                r.Byte()
                xRows.Add(xTypes.Select(Function(t) r.Value(t)).ToArray())
            End While
            Dim xDone As Integer = Engine.BulkInsert(xSession, xNames, xRows)
            w.Done(&HFD, &H10, 0, xDone)
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&HFD, 2, 0, 0)
        End Try
    End Sub
End Class

''' <summary>What one client connection has set.</summary>
Public Class Session
    Public Connection As SqliteConnection
    Public FmtOnly As Boolean
    Public Browse As Boolean
    Public BulkTable As String
End Class

''' <summary>A TDS TYPE_INFO: the type byte, its length and, for decimals, precision and scale.</summary>
Public Class TdsType
    Public Type As Byte
    Public Length As Integer
    Public Precision As Byte
    Public Scale As Byte
End Class

''' <summary>Reads TDS values from a request.</summary>
Public Class TdsReader
    Private ReadOnly d As Byte()
    Public Position As Integer

    Public Sub New(ByVal xData As Byte())
        d = xData
    End Sub

    Public Function [Byte]() As Byte
        Position += 1
        Return d(Position - 1)
    End Function

    Public Function Word16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(d, Position - 2)
    End Function

    Public Function Int() As Integer
        Position += 4
        Return BitConverter.ToInt32(d, Position - 4)
    End Function

    Public Function Take(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(d, Position, b, 0, n)
        Position += n
        Return b
    End Function

    Public Function Chars(ByVal n As Integer) As String
        Return Encoding.Unicode.GetString(Take(n * 2))
    End Function

    Public Function TypeInfo() As TdsType
        Dim t As New TdsType With {.Type = [Byte]()}
        Select Case t.Type
            Case &H30, &H32 : t.Length = 1
            Case &H34 : t.Length = 2
            Case &H38, &H3A, &H3B, &H7A : t.Length = 4
            Case &H3C, &H3D, &H3E, &H7F : t.Length = 8
            Case &H26, &H68, &H6D, &H6E, &H6F : t.Length = [Byte]()
            Case &H6A, &H6C : t.Length = [Byte]() : t.Precision = [Byte]() : t.Scale = [Byte]()
            Case &H2A : t.Scale = [Byte]()
            Case &HA7, &HAF, &HE7, &HEF : t.Length = Word16() : Position += 5
            Case &H23, &H63 : t.Length = Int() : Position += 5
            Case Else : Throw New NotSupportedException("TDS type 0x" & t.Type.ToString("X2") & " is not supported by the stand-in")
        End Select
        Return t
    End Function

    Public Function Value(ByVal t As TdsType) As Object
        Dim n As Integer
        Select Case t.Type
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H7A, &H3C, &H3D, &H3E, &H7F : n = t.Length
            Case &HA7, &HAF, &HE7, &HEF
                If t.Length = &HFFFF Then Return Plp(t)
                n = Word16()
                If n = &HFFFF Then Return DBNull.Value
            Case &H23, &H63
                n = Int()
                If n < 0 Then Return DBNull.Value
            Case Else
                n = [Byte]()
        End Select
        If n = 0 AndAlso t.Type <> &HE7 AndAlso t.Type <> &HA7 AndAlso t.Type <> &HEF AndAlso t.Type <> &HAF Then Return DBNull.Value
        Return Decode(t, Take(n))
    End Function

    Private Function Plp(ByVal t As TdsType) As Object
        Dim xTotal As ULong = BitConverter.ToUInt64(Take(8), 0)
        If xTotal = ULong.MaxValue Then Return DBNull.Value
        Dim xAll As New MemoryStream()
        Do
            Dim n As Integer = Int()
            If n = 0 Then Exit Do
            xAll.Write(Take(n), 0, n)
        Loop
        Return Decode(t, xAll.ToArray())
    End Function

    Private Shared Function Decode(ByVal t As TdsType, ByVal b As Byte()) As Object
        Select Case t.Type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            ' Every varchar, char and text value is decoded as Latin-1 (code page 28591), and the
            ' collation bytes read in TypeInfo are ignored, whereas SQL Server uses the code page
            ' of the value's collation.
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(28591).GetString(b)
            Case &H30, &H32, &H34, &H38, &H26, &H7F
                Select Case b.Length
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3C, &H7A, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H6A, &H6C
                Dim xPart(3) As Integer
                For i As Integer = 0 To Math.Min(3, (b.Length - 1) \ 4 - 1)
                    xPart(i) = BitConverter.ToInt32(b, 1 + i * 4)
                Next
                Return New Decimal(xPart(0), xPart(1), xPart(2), b(0) = 0, t.Scale)
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4)) * 100000L \ 3L)
            Case &H2A
                Dim xTimeLength As Integer = b.Length - 3
                Dim xTime As Long = 0
                For i As Integer = xTimeLength - 1 To 0 Step -1
                    xTime = (xTime << 8) Or b(i)
                Next
                Dim xDays As Integer = b(xTimeLength) Or (b(xTimeLength + 1) << 8) Or (b(xTimeLength + 2) << 16)
                Return New DateTime(1, 1, 1).AddDays(xDays).AddTicks(xTime * CLng(Math.Pow(10, 7 - t.Scale)))
        End Select
        Throw New NotSupportedException("TDS type 0x" & t.Type.ToString("X2") & " is not supported by the stand-in")
    End Function
End Class

''' <summary>Writes TDS tokens into a response.</summary>
Public Class TdsWriter
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly s As New MemoryStream()

    Public Function ToArray() As Byte()
        Return s.ToArray()
    End Function

    Public Sub Bytes(ByVal ParamArray b As Byte())
        s.Write(b, 0, b.Length)
    End Sub

    Public Sub Word16(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub

    Public Sub Int(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(ByVal v As String)
        Bytes(CByte(v.Length))
        Bytes(Encoding.Unicode.GetBytes(v))
    End Sub

    Public Sub UsVarChar(ByVal v As String)
        Word16(v.Length)
        Bytes(Encoding.Unicode.GetBytes(v))
    End Sub

    Public Sub EnvChange(ByVal xType As Byte, ByVal xNew As String, ByVal xOld As String)
        Bytes(&HE3) : Word16(3 + (xNew.Length + xOld.Length) * 2)
        Bytes(xType) : BVarChar(xNew) : BVarChar(xOld)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub Done(ByVal xToken As Byte, ByVal xStatus As Integer, ByVal xCommand As Integer, ByVal xCount As Long)
        Bytes(xToken) : Word16(xStatus) : Word16(xCommand) : Bytes(BitConverter.GetBytes(xCount))
    End Sub

    Public Sub ErrorToken(ByVal xMessage As String)
        If xMessage.Length > 2000 Then xMessage = xMessage.Substring(0, 2000)
        Dim xServer As String = "standin"
        Bytes(&HAA) : Word16(4 + 1 + 1 + 2 + xMessage.Length * 2 + 1 + xServer.Length * 2 + 1 + 4)
        Int(50000) : Bytes(1, 16) : UsVarChar(xMessage) : BVarChar(xServer) : Bytes(0) : Int(1)
    End Sub

    Public Sub ColMetaData(ByVal xColumns As List(Of ResultColumn))
        Bytes(&H81) : Word16(xColumns.Count)
        For Each c In xColumns
            Int(0)
            Word16(If(c.Nullable, 1, 0) Or If(c.Identity, &H10, If(c.BaseTable <> "", 8, 0)))
            If c.Fixed Then
                Bytes(FixedType(c))
                BVarChar(c.Name)
                Continue For
            End If
            Bytes(c.TdsType)
            Select Case c.TdsType
                ' Non-fixed columns are declared as nvarchar(8000 bytes) or numeric(38, scale)
                ' whatever their source, and Row cuts text to 4000 characters, while SQL Server
                ' declares each column's real length and precision.
                Case &HE7 : Word16(8000) : Bytes(Collation)
                Case &H6A : Bytes(17, 38, c.Scale)
                Case Else : Bytes(CByte(c.Length))
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ''' <summary>SQL Server sends a column that holds no nulls in the fixed-length form of its type.</summary>
    Private Shared Function FixedType(ByVal c As ResultColumn) As Byte
        Select Case c.TdsType
            Case &H26 : Return If(c.Length = 4, &H38, &H7F)
            Case &H68 : Return &H32
            Case &H6D : Return &H3E
            Case &H6E : Return &H3C
            Case &H6F : Return &H3D
        End Select
        Return 0
    End Function

    ''' <summary>Browse-mode answer: the base tables (TABNAME) and each column's origin (COLINFO).</summary>
    Public Sub BrowseInfo(ByVal xColumns As List(Of ResultColumn))
        Dim xTables As List(Of String) = xColumns.Where(Function(c) c.BaseTable <> "").Select(Function(c) c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Bytes(&HA4) : Word16(xTables.Sum(Function(t) 3 + t.Length * 2))
        For Each t In xTables
            Bytes(1) : UsVarChar(t)
        Next
        Dim xInfo As New TdsWriter()
        For i As Integer = 0 To xColumns.Count - 1
            Dim c As ResultColumn = xColumns(i)
            Dim xTable As Integer = xTables.FindIndex(Function(t) String.Equals(t, c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1
            Dim xDifferent As Boolean = xTable > 0 AndAlso c.BaseColumn <> c.Name
            xInfo.Bytes(CByte(i + 1), CByte(xTable), CByte(If(xTable = 0, 4, 0) Or If(c.IsKey, 8, 0) Or If(xDifferent, &H20, 0)))
            If xDifferent Then xInfo.BVarChar(c.BaseColumn)
        Next
        Dim b As Byte() = xInfo.ToArray()
        Bytes(&HA5) : Word16(b.Length) : Bytes(b)
    End Sub

    Public Sub Row(ByVal xColumns As List(Of ResultColumn), ByVal xValues As Object())
        Bytes(&HD1)
        For i As Integer = 0 To xColumns.Count - 1
            Dim c As ResultColumn = xColumns(i)
            Dim v As Object = xValues(i)
            If v Is Nothing OrElse IsDBNull(v) Then
                If c.TdsType = &HE7 Then Word16(&HFFFF) Else Bytes(0)
                Continue For
            End If
            Select Case c.TdsType
                Case &HE7
                    Dim xText As String = If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(v, CultureInfo.InvariantCulture))
                    If c.PadTo > 0 Then xText = xText.PadRight(c.PadTo)
                    If xText.Length > 4000 Then xText = xText.Substring(0, 4000)
                    Word16(xText.Length * 2) : Bytes(Encoding.Unicode.GetBytes(xText))
                Case &H26
                    If Not c.Fixed Then Bytes(CByte(c.Length))
                    If c.Length = 4 Then Int(Convert.ToInt32(v)) Else Bytes(BitConverter.GetBytes(Convert.ToInt64(v)))
                Case &H68
                    If Not c.Fixed Then Bytes(1)
                    Bytes(CByte(If(Convert.ToBoolean(v), 1, 0)))
                Case &H6D
                    If Not c.Fixed Then Bytes(8)
                    Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
                Case &H6E
                    Dim m As Long = CLng(Decimal.Round(Convert.ToDecimal(v) * 10000D))
                    If Not c.Fixed Then Bytes(8)
                    Int(CInt(m >> 32)) : Bytes(BitConverter.GetBytes(CUInt(m And &HFFFFFFFFL)))
                Case &H6A
                    Dim x As Decimal = Decimal.Truncate(Decimal.Round(Convert.ToDecimal(v), c.Scale) * CDec(Math.Pow(10, c.Scale)))
                    Dim xBits As Integer() = Decimal.GetBits(Math.Abs(x))
                    Bytes(17, CByte(If(x < 0, 0, 1))) : Int(xBits(0)) : Int(xBits(1)) : Int(xBits(2)) : Int(0)
                Case &H6F
                    Dim xDate As DateTime = SqlEngine.ToDate(v)
                    If Not c.Fixed Then Bytes(8)
                    Int(CInt((xDate.Date - New DateTime(1900, 1, 1)).TotalDays))
                    Int(CInt(Math.Round(xDate.TimeOfDay.Ticks * 3L / 100000.0)))
            End Select
        Next
    End Sub
End Class

''' <summary>One column of a result: its TDS type and, for browse mode, where it comes from.</summary>
Public Class ResultColumn
    Public Name As String
    Public TdsType As Byte
    Public Length As Integer
    Public Scale As Byte
    Public PadTo As Integer
    Public Nullable As Boolean = True
    Public Fixed As Boolean
    Public Identity As Boolean
    Public IsKey As Boolean
    Public BaseTable As String = ""
    Public BaseColumn As String = ""
End Class

Module Program
    ''' <summary>Usage: SqlStandIn.exe PORT DATAFOLDER [DATABASE=SCRIPT.sql ...]</summary>
    Sub Main(ByVal args() As String)
        Dim xServer As New TdsServer(CInt(args(0)), args(1))
        For Each xArg In args.Skip(2)
            Dim xParts() As String = xArg.Split({"="c}, 2)
            xServer.Engine.RunScript(xParts(0), xParts(1))
        Next
        xServer.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
