' Stand-in for the ADODB COM library (Microsoft ActiveX Data Objects, the ADODB interop assembly):
' only the members DatabaseManager uses to build a disconnected, client-side Recordset in memory.

Public Enum CursorLocationEnum
    adUseServer = 2
    adUseClient = 3
End Enum

Public Enum CursorTypeEnum
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockReadOnly = 1
    adLockPessimistic = 2
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

Public Enum FieldAttributeEnum
    adFldUnspecified = -1
    adFldIsNullable = &H20
End Enum

Public Enum DataTypeEnum
    adSmallInt = 2
    adInteger = 3
    adSingle = 4
    adDouble = 5
    adCurrency = 6
    adDate = 7
    adBoolean = 11
    adTinyInt = 16
    adUnsignedTinyInt = 17
    adUnsignedSmallInt = 18
    adUnsignedInt = 19
    adBigInt = 20
    adUnsignedBigInt = 21
    adChar = 129
    adVarChar = 200
End Enum

''' <summary>
''' Rows are kept in memory; the current row is the one last added.
''' </summary>
Public Class Recordset
    Private ReadOnly _rows As New List(Of Object())
    Private _position As Integer = -1
    Private _open As Boolean

    Public Sub New()
        Fields = New Fields(Me)
    End Sub

    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public ReadOnly Property Fields As Fields

    Public Sub Open(Source As Object, ActiveConnection As Object, CursorType As CursorTypeEnum, LockType As LockTypeEnum, Options As Integer)
        If _open Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
        _open = True
    End Sub

    ''' <summary>
    ''' FieldList and Values are ignored in this stub, so the new row starts with every field
    ''' Nothing; ADODB's AddNew assigns the given values to the new record.
    ''' </summary>
    Public Sub AddNew(FieldList As Object, Values As Object)
        If Not _open Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        _rows.Add(New Object(Fields.Count - 1) {})
        _position = _rows.Count - 1
    End Sub

    Friend ReadOnly Property IsOpen As Boolean
        Get
            Return _open
        End Get
    End Property

    Friend Function CurrentRow() As Object()
        If _position < 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Return _rows(_position)
    End Function
End Class

Public Class Fields
    Private ReadOnly _owner As Recordset
    Private ReadOnly _fields As New List(Of Field)

    Friend Sub New(owner As Recordset)
        _owner = owner
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _fields.Count
        End Get
    End Property

    Public Sub Append(Name As String, Type As DataTypeEnum, DefinedSize As Integer, Attrib As FieldAttributeEnum, FieldValue As Object)
        If _owner.IsOpen Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
        _fields.Add(New Field(_owner, _fields.Count, Name))
    End Sub

    ''' <summary>
    ''' Only a numeric position works here, since a field name makes CInt throw, whereas ADODB's
    ''' Fields also accept a field name.
    ''' </summary>
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Return _fields(CInt(Index))
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly _owner As Recordset
    Private ReadOnly _ordinal As Integer

    Friend Sub New(owner As Recordset, ordinal As Integer, name As String)
        _owner = owner
        _ordinal = ordinal
        Me.Name = name
    End Sub

    Public ReadOnly Property Name As String

    ''' <summary>The value of this field in the current row.</summary>
    Public Property Value As Object
        Get
            Return _owner.CurrentRow()(_ordinal)
        End Get
        Set(value As Object)
            _owner.CurrentRow()(_ordinal) = value
        End Set
    End Property
End Class
