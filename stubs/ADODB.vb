' Stand-in for the ADO COM library (ADODB), which these machines don't have: only the members that
' Modulos calls. Each Connection keeps one System.Data.Odbc session open and hands every statement
' on to it, so the code's own ODBC connection strings are used as they are. Recordsets read all
' rows at once, like a client cursor.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Namespace ADODB

    Public Enum ConnectModeEnum
        adModeUnknown = 0
        adModeRead = 1
        adModeReadWrite = 3
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
        adLockOptimistic = 3
    End Enum

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenStatic = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum FieldAttributeEnum
        adFldUpdatable = &H4
        adFldIsNullable = &H20
        adFldMayBeNull = &H40
        adFldLong = &H80
    End Enum

    Public Enum DataTypeEnum
        adEmpty = 0
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adVariant = 12
        adNumeric = 131
        adTinyInt = 16
        adBigInt = 20
        adGUID = 72
        adBinary = 128
        adChar = 129
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarBinary = 204
        adLongVarBinary = 205
    End Enum

    ''' <summary>One error of the driver, or of ADO itself (NativeError 0).</summary>
    Public Class [Error]
        Public Property NativeError As Integer
    End Class

    Public Class Errors
        Private ReadOnly lista As New List(Of [Error])

        Default Public ReadOnly Property Item(ByVal index As Integer) As [Error]
            Get
                If index < 0 OrElse index >= lista.Count Then Throw Falha(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.")
                Return lista(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return lista.Count
            End Get
        End Property

        Public Sub Clear()
            lista.Clear()
        End Sub

        Friend Sub Add(ByVal e As [Error])
            lista.Add(e)
        End Sub
    End Class

    Public Class Connection
        Public Property Mode As ConnectModeEnum = ConnectModeEnum.adModeUnknown
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Public Property ConnectionString As String = ""
        Public ReadOnly Property Errors As New Errors

        Private odbc As OdbcConnection
        Private aberta As Boolean

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(aberta, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public Sub Open()
            Errors.Clear()
            If aberta Then Throw Registra(3705, "Operation is not allowed when the object is open.")
            ' An OLE DB provider string names a provider that isn't installed here.
            If ConnectionString.TrimStart().StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                Throw Registra(3706, "Provider cannot be found. It may not be properly installed.")
            End If
            Dim nova As New OdbcConnection(ConnectionString)
            Try
                nova.Open()
            Catch ex As Exception
                nova.Dispose()
                Throw Registra(ex)
            End Try
            odbc = nova
            aberta = True
        End Sub

        Public Sub Close()
            Errors.Clear()
            If Not aberta Then Throw Registra(3704, "Operation is not allowed when the object is closed.")
            aberta = False
            Try
                odbc.Dispose()
            Catch
            End Try
            odbc = Nothing
        End Sub

        ''' <summary>
        ''' Options is ignored and CommandText is always sent to the driver as SQL text. In ADO,
        ''' Options tells how CommandText is to be read and whether rows are returned.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Integer = 0, Optional ByVal Options As Integer = -1) As Recordset
            Dim rs As New Recordset
            rs.Carrega(Me, CommandText, RecordsAffected)
            Return rs
        End Function

        ''' <summary>Runs one statement; rows come back as the column list and the values.</summary>
        Friend Function Roda(ByVal sql As String, ByRef campos As List(Of Field), ByRef linhas As List(Of Object()), ByRef afetados As Integer) As Boolean
            Errors.Clear()
            If Not aberta Then Throw Registra(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.")
            Try
                Using cmd As New OdbcCommand(sql, odbc)
                    Using leitor As OdbcDataReader = cmd.ExecuteReader()
                        afetados = leitor.RecordsAffected
                        If leitor.FieldCount = 0 Then Return False
                        campos = New List(Of Field)
                        Dim esquema As DataTable = leitor.GetSchemaTable()
                        For i As Integer = 0 To leitor.FieldCount - 1
                            Dim linha As DataRow = esquema.Rows(i)
                            Dim atributos As FieldAttributeEnum = FieldAttributeEnum.adFldUpdatable
                            If CBool(linha("AllowDBNull")) Then atributos = atributos Or FieldAttributeEnum.adFldIsNullable Or FieldAttributeEnum.adFldMayBeNull
                            If CBool(linha("IsLong")) Then atributos = atributos Or FieldAttributeEnum.adFldLong
                            campos.Add(New Field(leitor.GetName(i), Tipo(CType(CInt(linha("ProviderType")), OdbcType)), CInt(linha("ColumnSize")), atributos))
                        Next
                        linhas = New List(Of Object())
                        While leitor.Read()
                            Dim valores(leitor.FieldCount - 1) As Object
                            leitor.GetValues(valores)
                            ' ADO hands a TIME (adDBTime) as a Date: the time of day on 30/12/1899.
                            For j As Integer = 0 To valores.Length - 1
                                If TypeOf valores(j) Is TimeSpan Then valores(j) = New Date(1899, 12, 30).Add(DirectCast(valores(j), TimeSpan))
                            Next
                            linhas.Add(valores)
                        End While
                        Return True
                    End Using
                End Using
            Catch ex As Exception When TypeOf ex Is OdbcException OrElse TypeOf ex Is InvalidOperationException
                Throw Registra(ex)
            End Try
        End Function

        Private Shared Function Tipo(ByVal t As OdbcType) As DataTypeEnum
            Select Case t
                Case OdbcType.Char, OdbcType.NChar : Return DataTypeEnum.adChar
                Case OdbcType.VarChar, OdbcType.NVarChar : Return DataTypeEnum.adVarChar
                Case OdbcType.Text, OdbcType.NText : Return DataTypeEnum.adLongVarChar
                Case OdbcType.DateTime, OdbcType.Timestamp, OdbcType.SmallDateTime : Return DataTypeEnum.adDBTimeStamp
                Case OdbcType.Date : Return DataTypeEnum.adDBDate
                Case OdbcType.Time : Return DataTypeEnum.adDBTime
                Case OdbcType.Int : Return DataTypeEnum.adInteger
                Case OdbcType.SmallInt : Return DataTypeEnum.adSmallInt
                Case OdbcType.TinyInt : Return DataTypeEnum.adTinyInt
                Case OdbcType.BigInt : Return DataTypeEnum.adBigInt
                Case OdbcType.Decimal, OdbcType.Numeric : Return DataTypeEnum.adNumeric
                Case OdbcType.Double : Return DataTypeEnum.adDouble
                Case OdbcType.Real : Return DataTypeEnum.adSingle
                Case OdbcType.Bit : Return DataTypeEnum.adBoolean
                Case OdbcType.Binary : Return DataTypeEnum.adBinary
                Case OdbcType.VarBinary : Return DataTypeEnum.adVarBinary
                Case OdbcType.Image : Return DataTypeEnum.adLongVarBinary
                Case OdbcType.UniqueIdentifier : Return DataTypeEnum.adGUID
                Case Else : Return DataTypeEnum.adVariant
            End Select
        End Function

        ''' <summary>Keeps the driver's errors in Errors and gives the exception that ADO raises.</summary>
        Friend Function Registra(ByVal ex As Exception) As COMException
            Dim odbcEx As OdbcException = TryCast(If(TypeOf ex Is OdbcException, ex, ex.InnerException), OdbcException)
            If odbcEx Is Nothing Then Return Registra(-2147467259, ex.Message)
            For Each e As OdbcError In odbcEx.Errors
                Errors.Add(New [Error] With {.NativeError = e.NativeError})
            Next
            Return New COMException(odbcEx.Errors(0).Message, -2147467259)
        End Function

        Friend Function Registra(ByVal numero As Integer, ByVal texto As String) As COMException
            Errors.Add(New [Error])
            Return Falha(numero, texto)
        End Function
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public Property CommandText As String = ""
    End Class

    Public Class Field
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DataTypeEnum
        Public ReadOnly Property DefinedSize As Integer
        Public ReadOnly Property Attributes As FieldAttributeEnum
        Friend Recordset As Recordset
        Friend Ordinal As Integer

        Friend Sub New(ByVal pName As String, ByVal pType As DataTypeEnum, ByVal pDefinedSize As Integer, ByVal pAttributes As FieldAttributeEnum)
            Name = pName
            Type = pType
            DefinedSize = pDefinedSize
            Attributes = pAttributes
        End Sub

        ''' <summary>
        ''' Setting Value changes the row held in memory whatever the recordset's LockType. ADO
        ''' raises an error when a field of a read-only recordset is assigned.
        ''' </summary>
        Public Property Value As Object
            Get
                Return Recordset.LinhaAtual()(Ordinal)
            End Get
            Set(ByVal novo As Object)
                Recordset.LinhaAtual()(Ordinal) = If(novo, DBNull.Value)
            End Set
        End Property
    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly lista As New List(Of Field)
        Private ReadOnly dono As Recordset

        Friend Sub New(ByVal pDono As Recordset)
            dono = pDono
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return lista.Count
            End Get
        End Property

        ''' <summary>By ordinal, or by name without regard to case.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                If TypeOf index Is String Then
                    For Each f As Field In lista
                        If String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase) Then Return f
                    Next
                ElseIf IsNumeric(index) AndAlso CInt(index) >= 0 AndAlso CInt(index) < lista.Count Then
                    Return lista(CInt(index))
                End If
                Throw Falha(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.")
            End Get
        End Property

        ''' <summary>Adds a field to a recordset that is built by the caller, before it is opened.</summary>
        Public Sub Append(ByVal Name As String, ByVal Type As DataTypeEnum, Optional ByVal DefinedSize As Integer = 0, Optional ByVal Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUpdatable)
            If dono.State = ObjectStateEnum.adStateOpen Then Throw Falha(3219, "Operation is not allowed in this context.")
            Adiciona(New Field(Name, Type, DefinedSize, Attrib))
        End Sub

        Friend Sub Adiciona(ByVal f As Field)
            f.Recordset = dono
            f.Ordinal = lista.Count
            lista.Add(f)
        End Sub

        Friend Sub Limpa()
            lista.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lista.GetEnumerator()
        End Function
    End Class

    Public Class Recordset
        Public Property LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly
        Public Property CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Public Property CacheSize As Integer = 1
        Public ReadOnly Property Fields As Fields

        Private linhas As New List(Of Object())
        Private posicao As Integer
        Private aberto As Boolean

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(aberto, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        ''' <summary>
        ''' Source is a Command or SQL text. With no Source, opens the fields appended by the caller
        ''' as an empty recordset.
        ''' </summary>
        Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
            Dim conexao As Connection = TryCast(ActiveConnection, Connection)
            Dim sql As String = CStr(If(TypeOf Source Is Command, DirectCast(Source, Command).CommandText, Source))
            If TypeOf Source Is Command Then conexao = DirectCast(Source, Command).ActiveConnection
            If aberto Then
                If conexao Is Nothing Then Throw Falha(3705, "Operation is not allowed when the object is open.")
                conexao.Errors.Clear()
                Throw conexao.Registra(3705, "Operation is not allowed when the object is open.")
            End If
            If Source Is Nothing Then
                linhas = New List(Of Object())
                posicao = 0
                aberto = True
                Return
            End If
            If conexao Is Nothing Then Throw Falha(3709, "The connection cannot be used to perform this operation. It is either closed or invalid in this context.")
            Carrega(conexao, sql, 0)
        End Sub

        Friend Sub Carrega(ByVal conexao As Connection, ByVal sql As String, ByRef afetados As Integer)
            Dim campos As List(Of Field) = Nothing
            Dim novas As List(Of Object()) = Nothing
            ' A statement that yields no rows leaves the recordset closed, as in ADO.
            If Not conexao.Roda(sql, campos, novas, afetados) Then Return
            Fields.Limpa()
            For Each f As Field In campos
                Fields.Adiciona(f)
            Next
            linhas = novas
            posicao = 0
            aberto = True
        End Sub

        ''' <summary>
        ''' The count of rows read is always returned. ADO gives -1 when the cursor cannot report a
        ''' count, such as a forward-only server cursor.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                VerificaAberto()
                Return linhas.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                VerificaAberto()
                Return posicao >= linhas.Count
            End Get
        End Property

        ''' <summary>
        ''' On an empty recordset this leaves EOF true and raises no error. ADO raises error 3021
        ''' when MoveFirst or MoveLast is called on a recordset with both BOF and EOF true.
        ''' </summary>
        Public Sub MoveFirst()
            VerificaAberto()
            posicao = 0
        End Sub

        Public Sub MoveNext()
            VerificaAberto()
            If posicao >= linhas.Count Then Throw Falha(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            posicao += 1
        End Sub

        ''' <summary>
        ''' With no rows, the position becomes 0, EOF stays true and no error is raised, where ADO
        ''' raises error 3021.
        ''' </summary>
        Public Sub MoveLast()
            VerificaAberto()
            posicao = Math.Max(linhas.Count - 1, 0)
        End Sub

        ''' <summary>
        ''' A blank row is added in memory even when LockType is adLockReadOnly. ADO refuses AddNew
        ''' on a read-only recordset.
        ''' </summary>
        Public Sub AddNew()
            VerificaAberto()
            Dim valores(Fields.Count - 1) As Object
            For i As Integer = 0 To valores.Length - 1
                valores(i) = DBNull.Value
            Next
            linhas.Add(valores)
            posicao = linhas.Count - 1
        End Sub

        ''' <summary>Values are kept as they are set, so there is nothing left to save.</summary>
        Public Sub Update()
            VerificaAberto()
        End Sub

        Public Sub Close()
            VerificaAberto()
            aberto = False
        End Sub

        Friend Function LinhaAtual() As Object()
            VerificaAberto()
            If posicao >= linhas.Count Then Throw Falha(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            Return linhas(posicao)
        End Function

        Private Sub VerificaAberto()
            If Not aberto Then Throw Falha(3704, "Operation is not allowed when the object is closed.")
        End Sub
    End Class

    Friend Module Erros
        ''' <summary>The exception that ADO raises, with its error number.</summary>
        Friend Function Falha(ByVal numero As Integer, ByVal texto As String) As COMException
            Return New COMException(texto, &H800A0000 Or numero)
        End Function
    End Module

End Namespace
