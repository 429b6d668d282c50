' Stand-in for the SAP Business One client's UI API: matrices and grids with their columns and cells.
Namespace SAPbouiCOM

    Public Class Matrix
        Implements IDescribed
        Private ReadOnly mItem As Item
        Private ReadOnly mColumns As Columns
        Private mRows As Integer
        Private ReadOnly mSelected As New HashSet(Of Integer)

        Friend Sub New(ByVal item As Item)
            mItem = item
            mColumns = New Columns(Me)
        End Sub
        Friend ReadOnly Property Form As Form
            Get
                Return mItem.Form
            End Get
        End Property
        Public ReadOnly Property Item As Item
            Get
                Return mItem
            End Get
        End Property
        Public ReadOnly Property Columns As Columns
            Get
                Return mColumns
            End Get
        End Property
        Public ReadOnly Property RowCount As Integer
            Get
                Return mRows
            End Get
        End Property
        Public ReadOnly Property VisualRowCount As Integer
            Get
                Return mRows
            End Get
        End Property
        Public Property SelectionMode As BoMatrixSelect = BoMatrixSelect.ms_None
        Public Property Layout As Integer

        ''' <summary>Adds rows (1-based, after RowCount unless Position is given).</summary>
        Public Sub AddRow(Optional ByVal RowCount As Integer = 1, Optional ByVal Position As Integer = -1)
            For n = 1 To RowCount
                Dim at As Integer = If(Position < 0 OrElse Position > mRows, mRows, Position)
                For Each c As Column In mColumns
                    c.InsertRow(at)
                Next
                mRows += 1
                If Position >= 0 Then Position += 1
            Next
        End Sub
        Public Sub DeleteRow(ByVal RowNum As Integer)
            If RowNum < 1 OrElse RowNum > mRows Then Throw New ArgumentException("Matrix - Row out of range [" & RowNum & "]")
            For Each c As Column In mColumns
                c.RemoveRow(RowNum - 1)
            Next
            mRows -= 1
            mSelected.Clear()
        End Sub
        Public Sub Clear()
            For Each c As Column In mColumns
                c.ClearRows()
            Next
            mRows = 0
            mSelected.Clear()
        End Sub
        Public Sub SelectRow(ByVal RowNum As Integer, ByVal [Select] As Boolean, ByVal MultiSelect As Boolean)
            If Not MultiSelect Then mSelected.Clear()
            If [Select] Then mSelected.Add(RowNum) Else mSelected.Remove(RowNum)
        End Sub
        Public Function IsRowSelected(ByVal RowNum As Integer) As Boolean
            Return mSelected.Contains(RowNum)
        End Function
        ''' <summary>
        ''' Order is ignored here, and rows always come back in ascending row number, even where the
        ''' client would give them in the order they were selected.
        ''' </summary>
        Public Function GetNextSelectedRow(Optional ByVal StartingRow As Integer = 0, Optional ByVal Order As Integer = 0) As Integer
            For Each r In mSelected.OrderBy(Function(x) x)
                If r > StartingRow Then Return r
            Next
            Return -1
        End Function
        ''' <summary>
        ''' AutoResizeColumns does nothing here, unlike the client, which fits each column's width
        ''' to its contents.
        ''' </summary>
        Public Sub AutoResizeColumns()
        End Sub
        Public Sub FlushToDataSource()
            For Each c As Column In mColumns
                c.Flush()
            Next
        End Sub
        ''' <summary>Fills the rows from the data sources the columns are bound to.</summary>
        Public Sub LoadFromDataSource()
            Dim size As Integer = -1
            For Each c As Column In mColumns
                Dim n = c.SourceSize()
                If n >= 0 Then size = Math.Max(size, n)
            Next
            Clear()
            If size > 0 Then AddRow(size)
            For Each c As Column In mColumns
                c.Load()
            Next
        End Sub
        ''' <summary>Copies the bound user data sources into row RowNum (what SetLineData does).</summary>
        Public Sub SetLineData(ByVal RowNum As Integer)
            For Each c As Column In mColumns
                c.SetLine(RowNum)
            Next
        End Sub
        ''' <summary>Copies row RowNum into the bound user data sources.</summary>
        Public Sub GetLineData(ByVal RowNum As Integer)
            For Each c As Column In mColumns
                c.GetLine(RowNum)
            Next
        End Sub
        Public Function GetCellSpecific(ByVal ColumnUID As Object, ByVal RowNum As Integer) As Object
            Return mColumns.Item(ColumnUID).Cells.Item(RowNum).Specific
        End Function
        Public Function Describe() As String Implements IDescribed.Describe
            Dim sb As New Text.StringBuilder
            sb.Append(mRows & " rows; columns " & String.Join(" | ", mColumns.Cast(Of Column)().Select(Function(c) c.UniqueID)))
            For r = 1 To mRows
                sb.AppendLine()
                sb.Append("    " & r & ": " & String.Join(" | ", mColumns.Cast(Of Column)().Select(Function(c) c.Cell(r).Shown())))
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class Columns
        Implements IEnumerable
        Private ReadOnly mMatrix As Matrix
        Private ReadOnly mList As New List(Of Column)
        Friend Sub New(ByVal matrix As Matrix)
            mMatrix = matrix
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As Column
            If TypeOf Index Is String Then
                Dim c = mList.Find(Function(x) x.UniqueID = CStr(Index))
                If c Is Nothing Then Throw New ArgumentException("Column - Invalid column [" & CStr(Index) & "] in " & mMatrix.Item.UniqueID)
                Return c
            End If
            Return mList(CInt(Index))
        End Function
        Public Function Add(ByVal UniqueID As String, ByVal ColumnType As BoFormItemTypes) As Column
            If mList.Exists(Function(x) x.UniqueID = UniqueID) Then Throw New ArgumentException("Column - Already exists [" & UniqueID & "]")
            Dim c As New Column(mMatrix, UniqueID, ColumnType)
            For r = 1 To mMatrix.RowCount
                c.InsertRow(r - 1)
            Next
            mList.Add(c)
            Return c
        End Function
        Public Sub Remove(ByVal Index As Object)
            mList.Remove(Item(Index))
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Public Class Column
        Private ReadOnly mMatrix As Matrix
        Private ReadOnly mCells As New List(Of Cell)
        Private ReadOnly mBind As DataBind
        Friend Sub New(ByVal matrix As Matrix, ByVal uid As String, ByVal type As BoFormItemTypes)
            mMatrix = matrix
            UniqueID = uid
            Me.Type = type
            mBind = New DataBind(matrix.Form)
        End Sub
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public Property TitleObject As New ColumnTitle
        Public Property Title As String
            Get
                Return TitleObject.Caption
            End Get
            Set(ByVal v As String)
                TitleObject.Caption = v
            End Set
        End Property
        Public Property Description As String = ""
        Public Property Editable As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Width As Integer
        Public Property DisplayDesc As Boolean
        Public Property RightJustified As Boolean
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""
        Public ReadOnly Property ValidValues As New ValidValues
        ''' <summary>
        ''' ExtendedObject always gives Nothing here, whatever the column's type. In the client it
        ''' gives the object that goes with that type.
        ''' </summary>
        Public ReadOnly Property ExtendedObject As Object
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property DataBind As DataBind
            Get
                Return mBind
            End Get
        End Property
        Public ReadOnly Property Cells As New ColumnCells(Me)
        Friend ReadOnly Property Matrix As Matrix
            Get
                Return mMatrix
            End Get
        End Property
        Friend Function Cell(ByVal row As Integer) As Cell
            If row < 1 OrElse row > mCells.Count Then Throw New ArgumentException("Cell - Row out of range [" & row & "] in " & UniqueID)
            Return mCells(row - 1)
        End Function
        Friend Sub InsertRow(ByVal at As Integer)
            mCells.Insert(at, New Cell(Me))
        End Sub
        Friend Sub RemoveRow(ByVal at As Integer)
            mCells.RemoveAt(at)
        End Sub
        Friend Sub ClearRows()
            mCells.Clear()
        End Sub
        Friend Function SourceSize() As Integer
            If Not mBind.DataBound OrElse mBind.TableName = "" Then Return -1
            Dim d = mMatrix.Form.DataSources.DBDataSources.Find(mBind.TableName)
            Return If(d Is Nothing, -1, d.Size)
        End Function
        Friend Sub Load()
            If Not mBind.DataBound Then Return
            For r = 1 To mCells.Count
                If mBind.TableName <> "" Then mCells(r - 1).Text = mBind.Value(r - 1)
            Next
        End Sub
        Friend Sub Flush()
            If Not mBind.DataBound OrElse mBind.TableName = "" Then Return
            For r = 1 To mCells.Count
                mBind.Value(r - 1) = mCells(r - 1).Text
            Next
        End Sub
        Friend Sub SetLine(ByVal row As Integer)
            If mBind.DataBound AndAlso mBind.TableName = "" Then Cell(row).Text = mBind.Value
        End Sub
        Friend Sub GetLine(ByVal row As Integer)
            If mBind.DataBound AndAlso mBind.TableName = "" Then mBind.Value = Cell(row).Text
        End Sub
    End Class

    Public Class ColumnTitle
        Public Property Caption As String = ""
        Public Property Sortable As Boolean
    End Class

    Public Class ColumnCells
        Private ReadOnly mColumn As Column
        Friend Sub New(ByVal column As Column)
            mColumn = column
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mColumn.Matrix.RowCount
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As Cell
            Return mColumn.Cell(CInt(Index))
        End Function
    End Class

    ''' <summary>One cell of a matrix column; its Specific is an item-like object of the column's type.</summary>
    Public Class Cell
        Private ReadOnly mColumn As Column
        Private ReadOnly mSpecific As Object
        Friend Property Text As String = ""
        Friend Sub New(ByVal column As Column)
            mColumn = column
            Select Case column.Type
                Case BoFormItemTypes.it_COMBO_BOX : mSpecific = New CellComboBox(Me, column)
                Case BoFormItemTypes.it_CHECK_BOX : mSpecific = New CellCheckBox(Me, column)
                Case Else : mSpecific = New CellEditText(Me)
            End Select
        End Sub
        Public ReadOnly Property Specific As Object
            Get
                Return mSpecific
            End Get
        End Property
        ''' <summary>
        ''' Clicking a cell does nothing here. The client selects the cell and raises the click
        ''' events for it.
        ''' </summary>
        Public Sub Click(Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular, Optional ByVal Modifiers As Integer = 0)
        End Sub
        Friend Function Shown() As String
            Return Text
        End Function
    End Class

    Public Class CellEditText
        Inherits EditText
        Private ReadOnly mCell As Cell
        Friend Sub New(ByVal cell As Cell)
            MyBase.New(Nothing)
            mCell = cell
        End Sub
        Friend Overrides Property Raw As String
            Get
                Return mCell.Text
            End Get
            Set(ByVal v As String)
                mCell.Text = If(v, "")
            End Set
        End Property
    End Class

    Public Class CellComboBox
        Inherits ComboBox
        Private ReadOnly mCell As Cell
        Private ReadOnly mColumn As Column
        Friend Sub New(ByVal cell As Cell, ByVal column As Column)
            MyBase.New(Nothing)
            mCell = cell
            mColumn = column
        End Sub
        Public Overloads ReadOnly Property ValidValues As ValidValues
            Get
                Return mColumn.ValidValues
            End Get
        End Property
        Public Overloads ReadOnly Property Selected As ValidValue
            Get
                Return mColumn.ValidValues.Find(mCell.Text)
            End Get
        End Property
        Public Overloads Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v = mColumn.ValidValues.Locate(Index, SearchKey)
            If v Is Nothing Then Throw New ArgumentException("ComboBox - Value not found [" & CStr(Index) & "] in " & mColumn.UniqueID)
            mCell.Text = v.Value
        End Sub
        Friend Overrides Property Raw As String
            Get
                Return mCell.Text
            End Get
            Set(ByVal v As String)
                mCell.Text = If(v, "")
            End Set
        End Property
    End Class

    Public Class CellCheckBox
        Inherits CheckBox
        Private ReadOnly mCell As Cell
        Friend Sub New(ByVal cell As Cell, ByVal column As Column)
            MyBase.New(Nothing)
            mCell = cell
            ValOn = column.ValOn
            ValOff = column.ValOff
        End Sub
        Friend Overrides Property Raw As String
            Get
                Return mCell.Text
            End Get
            Set(ByVal v As String)
                mCell.Text = If(v, "")
            End Set
        End Property
    End Class

    Public Class GridColumns
        ''' <summary>
        ''' Index is ignored here, and each call gives a new GridColumn. As a result, Editable or a
        ''' title set through one call is gone by the next call, unlike a grid column in the client.
        ''' </summary>
        Public Function Item(ByVal Index As Object) As GridColumn
            Return New GridColumn()
        End Function
    End Class

    Public Class GridColumn
        Public Property Editable As Boolean
        Public Property TitleObject As New ColumnTitle
    End Class

    Public Class Grid
        Implements IDescribed
        Private ReadOnly mItem As Item
        Friend Sub New(ByVal item As Item)
            mItem = item
        End Sub
        Public Property DataTable As DataTable
        Public ReadOnly Property Columns As New GridColumns
        ''' <summary>
        ''' AutoResizeColumns does nothing here, unlike the client, which fits the grid's columns to
        ''' their contents.
        ''' </summary>
        Public Sub AutoResizeColumns()
        End Sub
        Public Function Describe() As String Implements IDescribed.Describe
            Return ""
        End Function
    End Class

End Namespace
