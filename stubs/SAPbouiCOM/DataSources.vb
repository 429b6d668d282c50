' Stand-in for the SAP Business One client's UI API: a form's data sources. A DB data source asks the
' company database (the DI stand-in), which holds none of the add-on's user tables that the forms
' bind, and so holds no rows here; user data sources keep what is set.
Namespace SAPbouiCOM

    ''' <summary>
    ''' Only the members the add-on names exist here.
    ''' </summary>
    Public Class DataSources
        Public ReadOnly Property UserDataSources As New UserDataSources
        Public ReadOnly Property DBDataSources As New DBDataSources
        Public ReadOnly Property DataTables As New DataTables
    End Class

    Public Class UserDataSource
        Private mValue As String = ""
        Friend Sub New(ByVal uid As String, ByVal type As BoDataType, ByVal length As Integer)
            Me.UID = uid
            DataType = type
            Me.Length = length
        End Sub
        Public ReadOnly Property UID As String
        Public ReadOnly Property DataType As BoDataType
        Public ReadOnly Property Length As Integer
        Public Property ValueEx As String
            Get
                Return mValue
            End Get
            Set(ByVal v As String)
                mValue = Cells.ToStored(DataType, If(v, ""))
            End Set
        End Property
        ''' <summary>The value as the user sees it: dates in the user's date format (ValueEx keeps yyyyMMdd).</summary>
        Public Property Value As String
            Get
                Return Cells.ToShown(DataType, mValue)
            End Get
            Set(ByVal v As String)
                ValueEx = v
            End Set
        End Property
    End Class

    Public Class UserDataSources
        Implements IEnumerable
        Private ReadOnly mList As New List(Of UserDataSource)
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Add(ByVal UID As String, ByVal DataType As BoDataType, Optional ByVal Length As Integer = 0) As UserDataSource
            If Find(UID) IsNot Nothing Then Throw New ArgumentException("DataSource - Already exists [" & UID & "]")
            Dim u As New UserDataSource(UID, DataType, Length)
            mList.Add(u)
            Return u
        End Function
        Public Function Item(ByVal Index As Object) As UserDataSource
            If TypeOf Index Is String Then
                Dim u = Find(CStr(Index))
                If u Is Nothing Then Throw New ArgumentException("DataSource - Not found [" & CStr(Index) & "]")
                Return u
            End If
            Return mList(CInt(Index))
        End Function
        Friend Function Find(ByVal uid As String) As UserDataSource
            Return mList.Find(Function(x) x.UID = uid)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Public Class Condition
        Public Property [Alias] As String = ""
        Public Property Operation As BoConditionOperation
        Public Property CondVal As String = ""
        Public Property Relationship As BoConditionRelationship
        Public Property BracketOpenNum As Integer
        Public Property BracketCloseNum As Integer
    End Class

    Public Class Conditions
        Implements IEnumerable
        Private ReadOnly mList As New List(Of Condition)
        Public Function Add() As Condition
            Dim c As New Condition
            mList.Add(c)
            Return c
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Integer) As Condition
            Return mList(Index)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
        ''' <summary>The WHERE clause these conditions stand for.</summary>
        Friend Function ToSql() As String
            Dim sb As New Text.StringBuilder
            For i = 0 To mList.Count - 1
                Dim c = mList(i)
                If i > 0 Then sb.Append(If(mList(i - 1).Relationship = BoConditionRelationship.cr_OR, " OR ", " AND "))
                sb.Append(New String("("c, c.BracketOpenNum))
                Dim v = c.CondVal.Replace("'", "''")
                Select Case c.Operation
                    Case BoConditionOperation.co_GRATER_THAN : sb.Append("""" & c.Alias & """ > '" & v & "'")
                    Case BoConditionOperation.co_LESS_THAN : sb.Append("""" & c.Alias & """ < '" & v & "'")
                    Case BoConditionOperation.co_START : sb.Append("""" & c.Alias & """ LIKE '" & v & "%'")
                    Case BoConditionOperation.co_CONTAIN : sb.Append("""" & c.Alias & """ LIKE '%" & v & "%'")
                    Case BoConditionOperation.co_NOT_EQUAL : sb.Append("""" & c.Alias & """ <> '" & v & "'")
                    Case Else : sb.Append("""" & c.Alias & """ = '" & v & "'")
                End Select
                sb.Append(New String(")"c, c.BracketCloseNum))
            Next
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>A table of the company database bound to the form. Its rows come from Query.</summary>
    Public Class DBDataSource
        Private ReadOnly mRows As New List(Of Dictionary(Of String, String))
        Friend Sub New(ByVal table As String)
            TableName = table
        End Sub
        Public ReadOnly Property TableName As String
        Public Property Offset As Integer
        Public ReadOnly Property Size As Integer
            Get
                Return mRows.Count
            End Get
        End Property
        ''' <summary>Reads the table from the company database through the DI API.</summary>
        Public Sub Query(Optional ByVal Conditions As Conditions = Nothing)
            Dim where = If(Conditions Is Nothing OrElse Conditions.Count = 0, "", " WHERE " & Conditions.ToSql())
            ' The query runs, but the recordset is dropped and the rows are cleared, so Size is 0
            ' after every Query. In the UI API, Query loads the matching records into the data
            ' source.
            Dim rs As New SAPbobsCOM.Recordset()
            rs.DoQuery("SELECT * FROM """ & TableName & """" & where)
            mRows.Clear()
            Offset = 0
        End Sub
        Public Function GetValue(ByVal Index As Object, ByVal RecordNumber As Integer) As String
            If RecordNumber < 0 OrElse RecordNumber >= mRows.Count Then Throw New ArgumentException("DBDataSource - Row out of range [" & RecordNumber & "] in " & TableName)
            Dim v As String = Nothing
            mRows(RecordNumber).TryGetValue(CStr(Index), v)
            Return If(v, "")
        End Function
        Public Sub SetValue(ByVal Index As Object, ByVal RecordNumber As Integer, ByVal NewVal As String)
            If RecordNumber < 0 OrElse RecordNumber >= mRows.Count Then Throw New ArgumentException("DBDataSource - Row out of range [" & RecordNumber & "] in " & TableName)
            mRows(RecordNumber)(CStr(Index)) = NewVal
        End Sub
        Public Sub InsertRecord(ByVal RecordNumber As Integer)
            mRows.Insert(Math.Max(0, Math.Min(RecordNumber, mRows.Count)), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
        End Sub
        Public Sub RemoveRecord(ByVal RecordNumber As Integer)
            mRows.RemoveAt(RecordNumber)
        End Sub
        Public Sub Clear()
            mRows.Clear()
        End Sub
    End Class

    Public Class DBDataSources
        Implements IEnumerable
        Private ReadOnly mList As New List(Of DBDataSource)
        Public Function Add(ByVal TableName As String) As DBDataSource
            If Find(TableName) IsNot Nothing Then Throw New ArgumentException("DataSource - Already exists [" & TableName & "]")
            Dim d As New DBDataSource(TableName)
            mList.Add(d)
            Return d
        End Function
        Public Function Item(ByVal Index As Object) As DBDataSource
            If TypeOf Index Is String Then
                Dim d = Find(CStr(Index))
                If d Is Nothing Then Throw New ArgumentException("DataSource - Not found [" & CStr(Index) & "]")
                Return d
            End If
            Return mList(CInt(Index))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Friend Function Find(ByVal table As String) As DBDataSource
            Return mList.Find(Function(x) String.Equals(x.TableName, table, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    ''' <summary>A form's data table, filled by a query to the company database.</summary>
    Public Class DataTable
        Public Sub New(ByVal uid As String)
            UniqueID = uid
        End Sub
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Rows As New DataTableRows
        Public Sub ExecuteQuery(ByVal QueryStr As String)
            Dim rs As New SAPbobsCOM.Recordset()
            ' The statement runs and the recordset is discarded, so the table stays empty. In the
            ' UI API, ExecuteQuery fills the table with the result.
            rs.DoQuery(QueryStr)
        End Sub
        Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
            ' This stub throws for any column and row, because the table never has rows. In the UI
            ' API, GetValue returns the cell's value.
            Throw New ArgumentException("DataTable - Row out of range [" & rowIndex & "]")
        End Function
        Public Function IsEmpty() As Boolean
            ' This stub always returns True. The UI API reports whether the table holds any rows.
            Return True
        End Function
    End Class

    Public Class DataTableRows
        Public ReadOnly Property Count As Integer
            Get
                ' This stub always returns 0, where the UI API counts the table's rows.
                Return 0
            End Get
        End Property
    End Class

    Public Class DataTables
        Private ReadOnly mList As New List(Of DataTable)
        Public Function Add(ByVal UID As String) As DataTable
            Dim t As New DataTable(UID)
            mList.Add(t)
            Return t
        End Function
        Public Function Item(ByVal Index As Object) As DataTable
            If TypeOf Index Is String Then Return mList.Find(Function(x) x.UniqueID = CStr(Index))
            Return mList(CInt(Index))
        End Function
    End Class

    Public Class ChooseFromListCreationParams
        Public Property MultiSelection As Boolean
        Public Property ObjectType As String = ""
        Public Property UniqueID As String = ""
    End Class

    Public Class ChooseFromList
        Private mConditions As New Conditions
        Friend Sub New(ByVal p As ChooseFromListCreationParams)
            UniqueID = p.UniqueID
            ObjectType = p.ObjectType
            MultiSelection = p.MultiSelection
        End Sub
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property ObjectType As String
        Public ReadOnly Property MultiSelection As Boolean
        Public Function GetConditions() As Conditions
            Return mConditions
        End Function
        Public Sub SetConditions(ByVal Conditions As Conditions)
            mConditions = If(Conditions, New Conditions)
        End Sub
    End Class

    Public Class ChooseFromListCollection
        Private ReadOnly mList As New List(Of ChooseFromList)
        Public Function Add(ByVal CreationParams As ChooseFromListCreationParams) As ChooseFromList
            If mList.Exists(Function(x) x.UniqueID = CreationParams.UniqueID) Then Throw New ArgumentException("ChooseFromList - Already exists [" & CreationParams.UniqueID & "]")
            Dim c As New ChooseFromList(CreationParams)
            mList.Add(c)
            Return c
        End Function
        Public Function Item(ByVal Index As Object) As ChooseFromList
            If TypeOf Index Is String Then Return mList.Find(Function(x) x.UniqueID = CStr(Index))
            Return mList(CInt(Index))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
    End Class

End Namespace
