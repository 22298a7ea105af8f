' Stand-in for the host's record lists: records of named values (names are case-insensitive),
' sharing the headers of their list. Dates read with ValueAsDate are OLE Automation date numbers.
Namespace SmarTeam.Std.Interop.SmarTeam.SmRecList

    Public Enum SmDataTypesEnum
        sdtString = 1
        smString = 1
        sdtInteger = 2
    End Enum

    Public Class SmHeaders
        Friend ReadOnly Names As New List(Of String)

        Public Function HeaderExists(ByVal Name As String) As Boolean
            Return Names.Exists(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Sub Add(ByVal Name As String)
            If Not HeaderExists(Name) Then Names.Add(Name)
        End Sub
    End Class

    Public Class SmRecord
        Public ReadOnly Property Headers As SmHeaders
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            Me.New(New SmHeaders)
        End Sub

        Friend Sub New(ByVal Headers As SmHeaders)
            Me.Headers = Headers
        End Sub

        ' Sets each value of Source in this record.
        Friend Sub SetValues(ByVal Source As SmRecord)
            For Each kv In Source.Values
                Value(kv.Key) = kv.Value
            Next
        End Sub

        ' A name that the record does not hold reads as Nothing; writing it adds the header.
        Public Property Value(ByVal Name As String) As Object
            Get
                Dim v As Object = Nothing
                Values.TryGetValue(Name, v)
                Return v
            End Get
            Set(ByVal v As Object)
                Headers.Add(Name)
                Values(Name) = v
            End Set
        End Property

        Public Property ValueAsString(ByVal Name As String) As String
            Get
                Dim v As Object = Value(Name)
                Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
            End Get
            Set(ByVal v As String)
                Value(Name) = v
            End Set
        End Property

        Public Property ValueAsInteger(ByVal Name As String) As Integer
            Get
                Dim v As Object = Value(Name)
                Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
            End Get
            Set(ByVal v As Integer)
                Value(Name) = v
            End Set
        End Property

        Public Property ValueAsDate(ByVal Name As String) As Double
            Get
                Dim v As Object = Value(Name)
                Return If(v Is Nothing OrElse IsDBNull(v), 0, CDate(v).ToOADate())
            End Get
            Set(ByVal v As Double)
                Value(Name) = Date.FromOADate(v)
            End Set
        End Property
    End Class

    Public Class SmRecordList
        Public ReadOnly Property Headers As New SmHeaders
        Private ReadOnly Records As New List(Of SmRecord)

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Records.Count
            End Get
        End Property

        Public Function GetRecord(ByVal Index As Integer) As SmRecord
            Return Records(Index)
        End Function

        Public Sub AddHeader(ByVal Name As String, ByVal Size As Integer, ByVal DataType As Integer)
            Headers.Add(Name)
        End Sub

        ' Makes this list a copy of Source: its headers, then each record's values.
        Public Sub Copy(ByVal Source As SmRecordList)
            Clear()
            Headers.Names.AddRange(Source.Headers.Names)
            For Each r As SmRecord In Source.Records
                AddRecord(r)
            Next
        End Sub

        Public Sub Clear()
            Records.Clear()
            Headers.Names.Clear()
        End Sub

        ' Adds a record holding the values of Source.
        Friend Function AddRecord(Optional ByVal Source As SmRecord = Nothing) As SmRecord
            Dim r As New SmRecord(Headers)
            If Source IsNot Nothing Then r.SetValues(Source)
            Records.Add(r)
            Return r
        End Function

        ' Writing at index RecordCount adds a record.
        Private Function RecordAt(ByVal Index As Integer) As SmRecord
            If Index = Records.Count Then Return AddRecord()
            Return Records(Index)
        End Function

        Public Property Value(ByVal Name As String, ByVal Index As Integer) As Object
            Get
                Return Records(Index).Value(Name)
            End Get
            Set(ByVal v As Object)
                RecordAt(Index).Value(Name) = v
            End Set
        End Property

        Public Property ValueAsString(ByVal Name As String, ByVal Index As Integer) As String
            Get
                Return Records(Index).ValueAsString(Name)
            End Get
            Set(ByVal v As String)
                RecordAt(Index).ValueAsString(Name) = v
            End Set
        End Property

        Public Property ValueAsInteger(ByVal Name As String, ByVal Index As Integer) As Integer
            Get
                Return Records(Index).ValueAsInteger(Name)
            End Get
            Set(ByVal v As Integer)
                RecordAt(Index).ValueAsInteger(Name) = v
            End Set
        End Property

        Public ReadOnly Property ValueAsDate(ByVal Name As String, ByVal Index As Integer) As Double
            Get
                Return Records(Index).ValueAsDate(Name)
            End Get
        End Property
    End Class

End Namespace
