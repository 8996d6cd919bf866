' Stand-in for SmarTeam's record list library (SmRecList): a table of named columns (headers) and
' rows, as query results and object data are handed around. Names are matched without regard to
' case; a record is a one-row view that shares its row with the list it came from. An empty value (NULL in the
' database, or never set) reads as Nothing, which the code compares and converts as an empty or zero value.
Imports System.Globalization

Namespace SmarTeam.Std.Interop.SmarTeam.SmRecList

    Public Enum SmDataTypesEnum
        dtString = 0
        dtNumeric = 1
        sm_dtSmallInt = 2
        dtDate = 3
    End Enum

    Partial Public Class SmHeader
        Public Property Name As String
        Public Property Size As Integer
        Public Property DataType As SmDataTypesEnum
    End Class

    Partial Public Class SmHeaders
        Friend ReadOnly List As New List(Of SmHeader)

        Public Function HeaderExists(ByVal name As String) As Boolean
            Return IndexOf(name) >= 0
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As SmHeader
            Get
                Return List(index)
            End Get
        End Property

        Friend Function IndexOf(ByVal name As String) As Integer
            For i As Integer = 0 To List.Count - 1
                If String.Equals(List(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
    End Class

    ''' <summary>A list of rows under named headers; a value's row defaults to the first.</summary>
    Partial Public Class ISmRecordList
        Friend HeaderSet As New SmHeaders
        Friend Rows As New List(Of List(Of Object))
        ' Headers whose values were set since the data was read from the database (what UpdateEx writes).
        Friend Dirty As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Headers As SmHeaders
            Get
                Return HeaderSet
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub AddHeader(ByVal name As String, ByVal size As Integer, ByVal dataType As SmDataTypesEnum)
            If HeaderSet.HeaderExists(name) Then Throw New ArgumentException("Header " & name & " exists already.")
            HeaderSet.List.Add(New SmHeader With {.Name = name.ToUpperInvariant(), .Size = size, .DataType = dataType})
            For Each row In Rows
                row.Add(DBNull.Value)
            Next
        End Sub

        ''' <summary>Copies another list's headers and rows into this one, replacing what it held.</summary>
        Public Sub Copy(ByVal source As ISmRecordList)
            HeaderSet = New SmHeaders
            HeaderSet.List.AddRange(source.HeaderSet.List)
            Rows = New List(Of List(Of Object))
            For Each row In source.Rows
                Rows.Add(New List(Of Object)(row))
            Next
        End Sub

        ''' <summary>A new empty list with this list's headers, from header startPos on.</summary>
        Public Function CloneHeaders(Optional ByRef startPos As Integer = 0) As Object
            Dim result As New SmRecordList
            For i As Integer = startPos To HeaderSet.Count - 1
                result.HeaderSet.List.Add(HeaderSet(i))
            Next
            Return result
        End Function

        Public Sub Clear()
            Rows.Clear()
        End Sub

        Public Function AddRecord() As Integer
            Dim row As New List(Of Object)
            For i As Integer = 1 To HeaderSet.Count
                row.Add(DBNull.Value)
            Next
            Rows.Add(row)
            Return Rows.Count - 1
        End Function

        Public Function GetRecord(ByVal row As Integer) As ISmRecord
            Dim rec As New SmRecord
            rec.HeaderSet = HeaderSet
            rec.Dirty = Dirty
            rec.Rows.Add(Rows(row))
            Return rec
        End Function

        Friend Function Column(ByVal name As String) As Integer
            Dim i As Integer = HeaderSet.IndexOf(name)
            If i < 0 Then Throw New ArgumentException("No header " & name & " in the record list.")
            Return i
        End Function

        Friend Function Cell(ByVal col As Integer, ByVal row As Integer) As Object
            Dim r = Rows(row)
            If col >= r.Count OrElse TypeOf r(col) Is DBNull Then Return Nothing
            Return r(col)
        End Function

        Friend Sub SetCell(ByVal name As String, ByVal row As Integer, ByVal value As Object)
            If Not HeaderSet.HeaderExists(name) Then AddHeader(name, -1, SmDataTypesEnum.dtString)
            While Rows.Count <= row
                AddRecord()
            End While
            Dim r = Rows(row)
            Dim col As Integer = HeaderSet.IndexOf(name)
            While r.Count <= col
                r.Add(DBNull.Value)
            End While
            r(col) = If(value Is Nothing, DBNull.Value, value)
            Dirty.Add(name)
        End Sub

        Default Public Property Value(ByVal name As String, Optional ByVal row As Integer = 0) As Object
            Get
                Return Cell(Column(name), row)
            End Get
            Set(ByVal v As Object)
                SetCell(name, row, v)
            End Set
        End Property

        Public Function ValueByIndex(ByVal col As Integer, ByVal row As Integer) As Object
            Return Cell(col, row)
        End Function

        Public Property ValueAsString(ByVal name As String, Optional ByVal row As Integer = 0) As String
            Get
                Return CStr(Value(name, row))
            End Get
            Set(ByVal v As String)
                SetCell(name, row, v)
            End Set
        End Property

        Public Property ValueAsInteger(ByVal name As String, Optional ByVal row As Integer = 0) As Integer
            Get
                Dim v = Value(name, row)
                Return If(IsEmpty(v), 0, CInt(v))
            End Get
            Set(ByVal v As Integer)
                SetCell(name, row, v)
            End Set
        End Property

        Public Property ValueAsDouble(ByVal name As String, Optional ByVal row As Integer = 0) As Double
            Get
                Dim v = Value(name, row)
                Return If(TypeOf v Is Date, ToOADate(v), If(IsEmpty(v), 0, CDbl(v)))
            End Get
            Set(ByVal v As Double)
                SetCell(name, row, v)
            End Set
        End Property

        ''' <summary>A date as an OLE Automation date (0 when empty); set from a date, an OLE date or a date text.</summary>
        Public Property ValueAsDate(ByVal name As String, Optional ByVal row As Integer = 0) As Object
            Get
                Return ToOADate(Value(name, row))
            End Get
            Set(ByVal v As Object)
                SetCell(name, row, ToDate(v))
            End Set
        End Property

        Friend Shared Function IsEmpty(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "")
        End Function

        Friend Shared Function ToOADate(ByVal v As Object) As Double
            If IsEmpty(v) Then Return 0
            If TypeOf v Is Date Then Return CDate(v).ToOADate()
            If TypeOf v Is String Then
                Dim d As Double
                If Double.TryParse(CStr(v), d) Then Return d
                Return CDate(v).ToOADate()
            End If
            Return CDbl(v)
        End Function

        Friend Shared Function ToDate(ByVal v As Object) As Object
            If IsEmpty(v) Then Return DBNull.Value
            If TypeOf v Is Date Then Return v
            Dim d As Double
            If TypeOf v Is String AndAlso Not Double.TryParse(CStr(v), d) Then Return CDate(v)
            d = CDbl(v)
            If d = 0 Then Return DBNull.Value
            Return Date.FromOADate(d)
        End Function
    End Class

    Partial Public Class SmRecordList
        Inherits ISmRecordList
    End Class

    Partial Public Class SmRecordListClass
        Inherits SmRecordList
    End Class

    ''' <summary>One row with its headers (object data, a query row, a hook's parameters).</summary>
    Partial Public Class ISmRecord
        Inherits ISmRecordList

        Public Property ValueAsSmallInt(ByVal name As String, Optional ByVal row As Integer = 0) As Short
            Get
                Return CShort(ValueAsInteger(name, row))
            End Get
            Set(ByVal v As Short)
                SetCell(name, row, v)
            End Set
        End Property

        Public ReadOnly Property ValueAsBoolean(ByVal name As String, Optional ByVal row As Integer = 0) As Boolean
            Get
                Dim v = Value(name, row)
                Return Not IsEmpty(v) AndAlso CBool(v)
            End Get
        End Property
    End Class

    <Runtime.InteropServices.ProgId("SmRecList.SmRecord")>
    Partial Public Class SmRecord
        Inherits ISmRecord
    End Class

End Namespace
