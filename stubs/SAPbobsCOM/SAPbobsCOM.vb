' Stand-in for the SAP Business One DI API (SAPbobsCOM) and the company database behind it.
' The company database is a SQLite file beside the program, made on first use from Company.sql: the
' tables SAP Business One fills for every company and the add-on reads (OADM and CINF with their one
' row, OBPL and USR6 with none: a new company without branches). It is opened read-only and answers
' under the names the statements use: plain, dbo. and the company DB's. Every statement the add-on
' sends is written to standard output as one "DI> <sql>" line and run there; one SQLite cannot run
' (T-SQL or HANA SQL it lacks, EXEC/CALL, a write, a table it does not hold) is answered with an
' empty result whose columns are the ones the statement selects. The metadata and business objects
' keep the values set and answer Add/Update as succeeded, writing one "DI> " line each.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports Mono.Data.Sqlite

Namespace SAPbobsCOM

    Public Enum BoDataServerTypes
        dst_MSSQL = 1
        dst_DB_2 = 2
        dst_SYBASE = 3
        dst_MSSQL2005 = 4
        dst_MAXDB = 5
        dst_MSSQL2008 = 6
        dst_MSSQL2012 = 7
        dst_MSSQL2014 = 8
        dst_HANADB = 9
        dst_MSSQL2016 = 10
        dst_MSSQL2017 = 11
        dst_MSSQL2019 = 15
    End Enum

    Public Enum BoObjectTypes
        oChartOfAccounts = 1
        oBusinessPartners = 2
        oInvoices = 13
        oCreditNotes = 14
        oPurchaseInvoices = 18
        oPurchaseCreditNotes = 19
        oJournalEntries = 30
        oMaterialRevaluation = 162
        BoRecordset = 300
        oUserTables = 153
        oUserFields = 152
        oUserKeys = 151
        oUserFieldsMD = 152
    End Enum

    Public Enum BoYesNoEnum
        tNO = 0
        tYES = 1
    End Enum

    Public Enum BoFieldTypes
        db_Alpha = 0
        db_Memo = 1
        db_Numeric = 2
        db_Date = 3
        db_Float = 4
    End Enum

    Public Enum BoFldSubTypes
        st_None = 0
        st_Address = 63
        st_Phone = 35
        st_Time = 84
        st_Rate = 82
        st_Sum = 83
        st_Price = 80
        st_Quantity = 81
        st_Percentage = 37
        st_Measurement = 77
        st_Link = 66
        st_Image = 73
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject = 0
        bott_MasterData = 1
        bott_MasterDataLines = 2
        bott_Document = 3
        bott_DocumentLines = 4
        bott_NoObjectAutoIncrement = 5
    End Enum

    Public Enum BoWfTransOpt
        wf_Commit = 0
        wf_RollBack = 1
    End Enum

    Public Enum BoGLMethod
        glm_WH = 0
        glm_ItemClass = 1
        glm_ItemLevel = 2
    End Enum

    ''' <summary>Writes what reached the company database, one line each.</summary>
    Friend Module DiLog
        Public Sub Write(ByVal text As String)
            Console.Out.WriteLine("DI> " & Regex.Replace(If(text, ""), "\s+", " ").Trim())
            Console.Out.Flush()
        End Sub
    End Module

    ''' <summary>The company database, opened once a company connects.</summary>
    Friend Module CompanyDatabase
        Private mConnection As SqliteConnection

        Public Sub Open(ByVal company As Company)
            If mConnection IsNot Nothing Then Return
            Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, company.CompanyDB & ".sqlite")
            If Not IO.File.Exists(file) Then
                Using made As New SqliteConnection("Data Source=" & file), cmd = made.CreateCommand(),
                      script As New StreamReader(GetType(CompanyDatabase).Assembly.GetManifestResourceStream("Company.sql"))
                    made.Open()
                    cmd.CommandText = script.ReadToEnd()
                    cmd.Parameters.AddWithValue("@CompanyName", company.CompanyName)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            mConnection = New SqliteConnection("Data Source=" & file & ";Read Only=True")
            mConnection.Open()
            Using cmd = mConnection.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @file AS dbo; ATTACH DATABASE @file AS """ & company.CompanyDB.Replace("""", """""") & """"
                cmd.Parameters.AddWithValue("@file", file)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The rows of a statement, its column names in names; Nothing when SQLite cannot run it.</summary>
        Public Function Run(ByVal sql As String, ByVal names As List(Of String)) As List(Of Object())
            If mConnection Is Nothing Then Return Nothing
            Try
                Using cmd = mConnection.CreateCommand()
                    cmd.CommandText = sql
                    Using reader = cmd.ExecuteReader()
                        Dim rows As New List(Of Object())
                        For i As Integer = 0 To reader.FieldCount - 1
                            names.Add(reader.GetName(i))
                        Next
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            reader.GetValues(row)
                            rows.Add(row)
                        End While
                        Return rows
                    End Using
                End Using
            Catch ex As SqliteException
                Return Nothing
            End Try
        End Function
    End Module

    Public Interface ICompany
        Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
    End Interface

    Public Class Company
        Implements ICompany

        Public Property Server As String = Environment.MachineName
        Public Property CompanyDB As String = If(Environment.GetEnvironmentVariable("SBO_COMPANYDB"), "SBODEMOCL")
        Public Property CompanyName As String = If(Environment.GetEnvironmentVariable("SBO_COMPANYNAME"), "Empresa Demo")
        Public Property UserName As String = If(Environment.GetEnvironmentVariable("SBO_USER"), "manager")
        Public Property Password As String = ""
        Public Property DbUserName As String = "sa"
        Public Property DbPassword As String = ""
        Public Property LicenseServer As String = ""
        Public Property UseTrusted As Boolean
        Public Property DbServerType As BoDataServerTypes = If(String.Equals(Environment.GetEnvironmentVariable("SBO_DBSERVERTYPE"), "HANA", StringComparison.OrdinalIgnoreCase), BoDataServerTypes.dst_HANADB, BoDataServerTypes.dst_MSSQL2016)
        Private mConnected As Boolean
        Private mTransaction As Boolean
        Private mLastKey As Integer

        ''' <summary>
        ''' Always succeeds and returns 0 without checking server, user, password or license server;
        ''' the real DI API returns a non-zero code when the connection fails.
        ''' </summary>
        Public Function Connect() As Integer
            CompanyDatabase.Open(Me)
            mConnected = True
            Return 0
        End Function

        Public Sub Disconnect()
            mConnected = False
        End Sub

        Public ReadOnly Property Connected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        Public ReadOnly Property InTransaction As Boolean
            Get
                Return mTransaction
            End Get
        End Property

        ''' <summary>
        ''' Only logged here: no work is grouped or undone, as the DI API does on wf_RollBack.
        ''' </summary>
        Public Sub StartTransaction()
            mTransaction = True
            DiLog.Write("BEGIN TRANSACTION")
        End Sub

        Public Sub EndTransaction(ByVal EndType As BoWfTransOpt)
            mTransaction = False
            DiLog.Write(If(EndType = BoWfTransOpt.wf_Commit, "COMMIT", "ROLLBACK"))
        End Sub

        ''' <summary>
        ''' Any type not listed, such as oChartOfAccounts or oPurchaseInvoices, gives a Documents
        ''' object here, while the DI API returns the object of that type.
        ''' </summary>
        Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object Implements ICompany.GetBusinessObject
            Select Case Object_Type
                Case BoObjectTypes.BoRecordset : Return New Recordset()
                Case BoObjectTypes.oUserTables : Return New UserTablesMD()
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD()
                Case BoObjectTypes.oUserKeys : Return New UserKeysMD()
                Case BoObjectTypes.oJournalEntries : Return New JournalEntries(Me)
                Case BoObjectTypes.oMaterialRevaluation : Return New MaterialRevaluation(Me)
                Case BoObjectTypes.oBusinessPartners : Return New BusinessPartners()
                Case Else : Return New Documents(Object_Type)
            End Select
        End Function

        ''' <summary>
        ''' Always reports code 0 and an empty message, as do the two methods below, since no call
        ''' here ever fails.
        ''' </summary>
        Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
            errCode = 0
            errMsg = ""
        End Sub

        Public Function GetLastErrorCode() As Integer
            Return 0
        End Function

        Public Function GetLastErrorDescription() As String
            Return ""
        End Function

        Friend Function NextKey() As String
            mLastKey += 1
            Return mLastKey.ToString()
        End Function

        ''' <summary>
        ''' Gives the last number handed out by NextKey, a counter starting at 1 for each Company
        ''' object and shared by journal entries and revaluations, not a key read from the database
        ''' as in the DI API.
        ''' </summary>
        Public Function GetNewObjectKey() As String
            Return mLastKey.ToString()
        End Function
    End Class

    Public Class Field
        Private ReadOnly mName As String
        Friend Sub New(ByVal name As String)
            mName = name
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return mName
            End Get
        End Property
        ''' <summary>
        ''' Only Long and Double values give a numeric type; dates, and every column of an empty
        ''' result, read as db_Alpha, whereas the DI API takes the type from the column definition.
        ''' </summary>
        Public ReadOnly Property Type As BoFieldTypes
            Get
                If TypeOf Value Is Long Then Return BoFieldTypes.db_Numeric
                If TypeOf Value Is Double Then Return BoFieldTypes.db_Float
                Return BoFieldTypes.db_Alpha
            End Get
        End Property
        ''' <summary>The current row's value; an empty result holds none.</summary>
        Public Property Value As Object
    End Class

    Public Class Fields
        Private ReadOnly mList As New List(Of Field)
        Friend Sub New(ByVal names As IEnumerable(Of String))
            For Each n In names
                mList.Add(New Field(n))
            Next
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        ''' <summary>
        ''' An unknown name or an index past the end adds an empty field instead of raising an error
        ''' as the DI API does.
        ''' </summary>
        Public Function Item(ByVal Index As Object) As Field
            If TypeOf Index Is String Then
                Dim f = mList.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then
                    f = New Field(CStr(Index))
                    mList.Add(f)
                End If
                Return f
            End If
            Dim i As Integer = CInt(Index)
            While mList.Count <= i
                mList.Add(New Field("Column" & mList.Count))
            End While
            Return mList(i)
        End Function
    End Class

    ''' <summary>Writes each statement as a "DI> " line and holds the rows the company database gives.</summary>
    Public Class Recordset
        Private mFields As New Fields(New String() {})
        Private mRows As New List(Of Object())
        Private mRow As Integer

        Public Sub DoQuery(ByVal QueryStr As String)
            DiLog.Write(QueryStr)
            Dim names As New List(Of String)
            mRows = CompanyDatabase.Run(QueryStr, names)
            If mRows Is Nothing Then
                mRows = New List(Of Object())
                names = SelectedColumns(QueryStr)
            End If
            mFields = New Fields(names)
            MoveFirst()
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return mRow >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BoF As Boolean
            Get
                Return mRows.Count = 0 OrElse mRow <= 0
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return mFields
            End Get
        End Property

        Public Sub MoveNext()
            MoveTo(mRow + 1)
        End Sub
        Public Sub MoveFirst()
            MoveTo(0)
        End Sub
        Public Sub MoveLast()
            MoveTo(mRows.Count - 1)
        End Sub

        Private Sub MoveTo(ByVal row As Integer)
            mRow = Math.Max(0, Math.Min(row, mRows.Count))
            If EoF Then Return
            For i As Integer = 0 To mFields.Count - 1
                mFields.Item(i).Value = mRows(mRow)(i)
            Next
        End Sub

        Public Function GetAsXML() As String
            Dim rows = mRows.Select(Function(r) New XElement("row", r.Select(Function(v, i) New XElement(XmlConvert.EncodeLocalName(mFields.Item(i).Name), Convert.ToString(v, CultureInfo.InvariantCulture)))))
            Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & New XElement("BOM", New XElement("BO", New XElement("AdmInfo", New XElement("Object", "oRecordSet")), New XElement("RecordSet", rows))).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>The column names of the outermost SELECT list, as an empty result still has them.</summary>
        Friend Shared Function SelectedColumns(ByVal sql As String) As List(Of String)
            Dim names As New List(Of String)
            If sql Is Nothing Then Return names
            Dim m = Regex.Match(sql, "^\s*(?:WITH\b.*?\)\s*)?SELECT\s+(?:DISTINCT\s+)?(?:TOP\s+\(?\d+\)?\s+)?", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Return names
            Dim depth As Integer = 0, start As Integer = m.Length, inStr As Boolean = False
            Dim parts As New List(Of String)
            Dim i As Integer = start
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c Then
                    inStr = Not inStr
                ElseIf Not inStr Then
                    If c = "("c Then
                        depth += 1
                    ElseIf c = ")"c Then
                        depth -= 1
                    ElseIf depth = 0 AndAlso c = ","c Then
                        parts.Add(sql.Substring(start, i - start))
                        start = i + 1
                    ElseIf depth = 0 AndAlso Regex.IsMatch(sql.Substring(i), "^\s(FROM|INTO)\b", RegexOptions.IgnoreCase) Then
                        Exit While
                    End If
                End If
                i += 1
            End While
            parts.Add(sql.Substring(start, Math.Min(i, sql.Length) - start))
            For Each p In parts
                Dim t = p.Trim()
                If t = "" Then Continue For
                Dim a = Regex.Match(t, "(?:\bAS\s+|\s)([""\[]?)([^\s""\[\]]+)\1\]?\s*$", RegexOptions.IgnoreCase)
                Dim n As String
                If a.Success AndAlso Not t.EndsWith(")") Then
                    n = a.Groups(2).Value
                ElseIf Regex.IsMatch(t, "^[\w\.""\[\]@#$]+$") Then
                    n = t.Substring(t.LastIndexOf("."c) + 1)
                Else
                    n = "Column" & names.Count
                End If
                names.Add(n.Trim(""""c, "["c, "]"c, "'"c))
            Next
            Return names
        End Function
    End Class

    ''' <summary>Base of the objects that keep the values set and write one line on Add/Update.</summary>
    Public MustInherit Class DiObject
        ''' <summary>
        ''' Add, Update and Remove in the classes derived from this call it and return 0, so none of
        ''' them ever reports a failure, whereas the DI API returns a non-zero code on rejected
        ''' data.
        ''' </summary>
        Protected Sub Report(ByVal verb As String, ByVal what As String)
            DiLog.Write(verb & " " & what)
        End Sub
    End Class

    Public Class ValidValuesMD
        Private ReadOnly mValues As New List(Of String())
        Private mCurrent As Integer = 0
        Public ReadOnly Property Count As Integer
            Get
                Return Math.Max(mValues.Count, 1)
            End Get
        End Property
        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            While mValues.Count <= LineNum
                mValues.Add(New String() {"", ""})
            End While
            mCurrent = LineNum
        End Sub
        Public Sub Add()
            SetCurrentLine(Math.Max(mValues.Count, mCurrent + 1))
        End Sub
        Public Property Value As String
            Get
                SetCurrentLine(mCurrent)
                Return mValues(mCurrent)(0)
            End Get
            Set(ByVal v As String)
                SetCurrentLine(mCurrent)
                mValues(mCurrent)(0) = v
            End Set
        End Property
        Public Property Description As String
            Get
                SetCurrentLine(mCurrent)
                Return mValues(mCurrent)(1)
            End Get
            Set(ByVal v As String)
                SetCurrentLine(mCurrent)
                mValues(mCurrent)(1) = v
            End Set
        End Property
        Friend Function Text() As String
            Return String.Join(",", mValues.Where(Function(v) v(0) <> "").Select(Function(v) v(0) & "=" & v(1)))
        End Function
    End Class

    Public Class UserTablesMD
        Inherits DiObject
        Public Property TableName As String = ""
        Public Property TableDescription As String = ""
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject
        ''' <summary>
        ''' Always False, so a table that exists reads as missing; the DI API returns True when it
        ''' finds the table, and the GetByKey of UserFieldsMD and UserKeysMD below behaves the same
        ''' way here.
        ''' </summary>
        Public Function GetByKey(ByVal TableName As String) As Boolean
            Return False
        End Function
        Public Function Add() As Integer
            Report("ADD UserTablesMD", "@" & TableName & " '" & TableDescription & "'")
            Return 0
        End Function
        Public Function Update() As Integer
            Report("UPDATE UserTablesMD", "@" & TableName & " '" & TableDescription & "'")
            Return 0
        End Function
        Public Function Remove() As Integer
            Report("REMOVE UserTablesMD", "@" & TableName)
            Return 0
        End Function
    End Class

    Public Class UserFieldsMD
        Inherits DiObject
        Public Property TableName As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
        Public Property EditSize As Integer
        Public Property Size As Integer
        Public Property DefaultValue As String = ""
        Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property LinkedTable As String = ""
        Public ReadOnly Property ValidValues As New ValidValuesMD
        Public Function GetByKey(ByVal TableName As String, ByVal FieldID As Integer) As Boolean
            Return False
        End Function
        Private Function Text() As String
            Return TableName & ".U_" & Name & " '" & Description & "' " & Type.ToString() & " " & SubType.ToString() & " " & EditSize & If(ValidValues.Text() = "", "", " [" & ValidValues.Text() & "]")
        End Function
        Public Function Add() As Integer
            Report("ADD UserFieldsMD", Text())
            Return 0
        End Function
        Public Function Update() As Integer
            Report("UPDATE UserFieldsMD", Text())
            Return 0
        End Function
        Public Function Remove() As Integer
            Report("REMOVE UserFieldsMD", TableName & ".U_" & Name)
            Return 0
        End Function
    End Class

    Public Class UserKeysMD_Elements
        Private ReadOnly mColumns As New List(Of String) From {""}
        Private mCurrent As Integer
        Public Property ColumnAlias As String
            Get
                Return mColumns(mCurrent)
            End Get
            Set(ByVal v As String)
                mColumns(mCurrent) = v
            End Set
        End Property
        Public Sub Add()
            mColumns.Add("")
            mCurrent = mColumns.Count - 1
        End Sub
        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            While mColumns.Count <= LineNum
                mColumns.Add("")
            End While
            mCurrent = LineNum
        End Sub
        Friend Function Text() As String
            Return String.Join(",", mColumns.Where(Function(c) c <> ""))
        End Function
    End Class

    Public Class UserKeysMD
        Inherits DiObject
        Public Property TableName As String = ""
        Public Property KeyName As String = ""
        Public Property Unique As BoYesNoEnum = BoYesNoEnum.tNO
        Public ReadOnly Property Elements As New UserKeysMD_Elements
        Public Function GetByKey(ByVal TableName As String, ByVal KeyID As Integer) As Boolean
            Return False
        End Function
        Public Function Remove() As Integer
            Report("REMOVE UserKeysMD", TableName & "." & KeyName)
            Return 0
        End Function
        Public Function Add() As Integer
            Report("ADD UserKeysMD", TableName & "." & KeyName & " (" & Elements.Text() & ")" & If(Unique = BoYesNoEnum.tYES, " UNIQUE", ""))
            Return 0
        End Function
    End Class

    Public Class Field_UDF
        Public Property Value As Object
    End Class

    Public Class Fields_UDF
        Private ReadOnly mFields As New Dictionary(Of String, Field_UDF)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' An unknown user field name is created on first use rather than raising an error as in
        ''' the DI API.
        ''' </summary>
        Public Function Item(ByVal Index As Object) As Field_UDF
            Dim key = CStr(Index)
            If Not mFields.ContainsKey(key) Then mFields(key) = New Field_UDF()
            Return mFields(key)
        End Function
        Friend Function Text() As String
            Return String.Join(", ", mFields.Select(Function(f) f.Key & "=" & Convert.ToString(f.Value.Value)))
        End Function
    End Class

    Public Class UserFields
        Public ReadOnly Property Fields As New Fields_UDF
    End Class

    ''' <summary>Lines of a business object: SetCurrentLine/Add move among them, the values are kept.</summary>
    Public MustInherit Class DiLines
        Protected ReadOnly mLines As New List(Of Dictionary(Of String, Object))
        Protected mCurrent As Integer
        Protected Sub New()
            mLines.Add(New Dictionary(Of String, Object))
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mLines.Count
            End Get
        End Property
        Public Function Add() As Integer
            mLines.Add(New Dictionary(Of String, Object))
            mCurrent = mLines.Count - 1
            Return 0
        End Function
        Public Sub SetCurrentLine(ByVal LineNum As Integer)
            mCurrent = LineNum
        End Sub
        Protected Function GetVal(ByVal key As String) As Object
            Dim v As Object = Nothing
            mLines(mCurrent).TryGetValue(key, v)
            Return v
        End Function
        Protected Sub SetVal(ByVal key As String, ByVal v As Object)
            mLines(mCurrent)(key) = v
        End Sub
        Friend Function Text() As String
            Return String.Join("; ", mLines.Where(Function(l) l.Count > 0).Select(Function(l) String.Join(", ", l.Select(Function(kv) kv.Key & "=" & Convert.ToString(kv.Value, Globalization.CultureInfo.InvariantCulture)))))
        End Function
    End Class

    Public Class JournalEntries_Lines
        Inherits DiLines
        Public Property AccountCode As String
            Get
                Return GetVal("AccountCode")
            End Get
            Set(ByVal v As String)
                SetVal("AccountCode", v)
            End Set
        End Property
        Public Property ShortName As String
            Get
                Return GetVal("ShortName")
            End Get
            Set(ByVal v As String)
                SetVal("ShortName", v)
            End Set
        End Property
        Public Property Debit As Double
            Get
                Return If(GetVal("Debit"), 0)
            End Get
            Set(ByVal v As Double)
                SetVal("Debit", v)
            End Set
        End Property
        Public Property Credit As Double
            Get
                Return If(GetVal("Credit"), 0)
            End Get
            Set(ByVal v As Double)
                SetVal("Credit", v)
            End Set
        End Property
        Public Property LineMemo As String
            Get
                Return GetVal("LineMemo")
            End Get
            Set(ByVal v As String)
                SetVal("LineMemo", v)
            End Set
        End Property
    End Class

    Public Class JournalEntries
        Inherits DiObject
        Private ReadOnly mCompany As Company
        Friend Sub New(ByVal company As Company)
            mCompany = company
        End Sub
        Public Property ReferenceDate As Date
        Public Property DueDate As Date
        Public Property TaxDate As Date
        Public Property Memo As String = ""
        Public Property Reference As String = ""
        Public Property Reference2 As String = ""
        Public ReadOnly Property Lines As New JournalEntries_Lines
        Public ReadOnly Property UserFields As New UserFields
        ''' <summary>
        ''' Logged whatever the lines hold; debits and credits are not checked to balance as the DI
        ''' API does before adding an entry.
        ''' </summary>
        Public Function Add() As Integer
            Report("ADD JournalEntries", mCompany.NextKey() & " " & ReferenceDate.ToString("yyyy-MM-dd") & " '" & Memo & "' " & UserFields.Fields.Text() & " [" & Lines.Text() & "]")
            Return 0
        End Function
    End Class

    Public Class MaterialRevaluation_lines
        Inherits DiLines
        Public Property ItemCode As String
            Get
                Return GetVal("ItemCode")
            End Get
            Set(ByVal v As String)
                SetVal("ItemCode", v)
            End Set
        End Property
        Public Property WarehouseCode As String
            Get
                Return GetVal("WarehouseCode")
            End Get
            Set(ByVal v As String)
                SetVal("WarehouseCode", v)
            End Set
        End Property
        Public Property Price As Double
            Get
                Return If(GetVal("Price"), 0)
            End Get
            Set(ByVal v As Double)
                SetVal("Price", v)
            End Set
        End Property
        Public Property DebitCredit As Double
            Get
                Return If(GetVal("DebitCredit"), 0)
            End Get
            Set(ByVal v As Double)
                SetVal("DebitCredit", v)
            End Set
        End Property
        Public Property RevaluationIncrementAccount As String
            Get
                Return GetVal("RevaluationIncrementAccount")
            End Get
            Set(ByVal v As String)
                SetVal("RevaluationIncrementAccount", v)
            End Set
        End Property
        Public Property RevaluationDecrementAccount As String
            Get
                Return GetVal("RevaluationDecrementAccount")
            End Get
            Set(ByVal v As String)
                SetVal("RevaluationDecrementAccount", v)
            End Set
        End Property
    End Class

    Public Class MaterialRevaluation
        Inherits DiObject
        Private ReadOnly mCompany As Company
        Friend Sub New(ByVal company As Company)
            mCompany = company
        End Sub
        Public Property DocDate As Date
        Public Property TaxDate As Date
        Public Property RevalType As String = "P"
        Public Property Series As Integer
        Public Property InflationRevaluation As BoYesNoEnum = BoYesNoEnum.tNO
        Public Property Comments As String = ""
        Public Property JournalMemo As String = ""
        Public Property Reference2 As String = ""
        Public ReadOnly Property Lines As New MaterialRevaluation_lines
        Public ReadOnly Property UserFields As New UserFields
        Public Function Add() As Integer
            Report("ADD MaterialRevaluation", mCompany.NextKey() & " " & DocDate.ToString("yyyy-MM-dd") & " " & RevalType & " '" & Comments & "' [" & Lines.Text() & "]")
            Return 0
        End Function
    End Class

    Public Class Documents
        Inherits DiObject
        Private ReadOnly mType As BoObjectTypes
        Private mKey As Integer
        Friend Sub New(ByVal type As BoObjectTypes)
            mType = type
        End Sub
        Public Property FolioNumber As Integer
        Public Property FolioPrefixString As String = ""
        Public Property Indicator As String = ""
        Public ReadOnly Property UserFields As New UserFields
        ''' <summary>
        ''' Always True for any number, with nothing loaded; the DI API returns False when no
        ''' document has that key.
        ''' </summary>
        Public Function GetByKey(ByVal DocEntry As Integer) As Boolean
            mKey = DocEntry
            Return True
        End Function
        Public Function Update() As Integer
            Report("UPDATE " & mType.ToString().Substring(1), mKey & " FolioPrefixString=" & FolioPrefixString & " FolioNumber=" & FolioNumber & " Indicator=" & Indicator & If(UserFields.Fields.Text() = "", "", " " & UserFields.Fields.Text()))
            Return 0
        End Function
    End Class

    Public Class BusinessPartners
        Inherits DiObject
        Private mKey As String = ""
        Public ReadOnly Property UserFields As New UserFields
        ''' <summary>
        ''' Always True for any code, as with Documents.GetByKey; the DI API returns False for a
        ''' business partner that does not exist.
        ''' </summary>
        Public Function GetByKey(ByVal CardCode As String) As Boolean
            mKey = CardCode
            Return True
        End Function
        Public Function Update() As Integer
            Report("UPDATE BusinessPartners", mKey & " " & UserFields.Fields.Text())
            Return 0
        End Function
    End Class

End Namespace
