' Stand-in for the host program (Foxtable): the event arguments its handlers receive, and its enums.
Imports SWF = System.Windows.Forms

Namespace Foxtable

    ''' <summary>
    ''' Enums and event-argument classes that the grid and form code hand to the host's event
    ''' handlers. Arguments carry read-only values set by Friend constructors. RowColEventArgs and
    ''' KeyEditEventArgs also carry a Cancel that the grid reads back after the handler. The Form
    ''' properties of RowColEventArgs and ChangeEditEventArgs look the form up through
    ''' Host.FormOfTable on each read. DrawCellEventArgs wraps a cell-painting event: Text starts as
    ''' the formatted value, StartDraw paints the background, border and text, and EndDraw marks the
    ''' paint handled. Finish, called after the handler, applies a named style's colours and
    ''' repaints any set text, unless EndDraw already ran.
    ''' </summary>
    Public Enum UserTypeEnum
        Developer
        Administrator
        User
    End Enum

    Public Enum TextAlignEnum
        Left
        Center
        Right
    End Enum

    Public Enum StateFilterEnum
        [Default]
        Added
        Modified
        UnChanged
        Original
        ModifiedOriginal
    End Enum

    Public Enum SystemEventTypeEnum
        CurrentCellChanged
    End Enum

    Public Enum DateTimeFormatEnum
        [Date]
        DateTime
    End Enum

    Public Enum AggregateEnum
        Count
        Sum
        Average
        Max
        Min
        Std
        StdPop
        Var
        VarPop
    End Enum

    Public Class BeforeCloseProjectEventArgs
        Inherits EventArgs
    End Class

    Public Class BeforeConnectOuterDataSourceEventArgs
        Inherits EventArgs
        Public Property Name As String
        Public Property ProjectPath As String
        Public Property ConnectionString As String
    End Class

    Public Class DataColEventArgs
        Inherits EventArgs
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property DataRow As DataRow
        Public ReadOnly Property DataCol As DataCol
        Public ReadOnly Property NewValue As Object

        Friend Sub New(t As DataTable, r As DataRow, c As DataCol, v As Object)
            DataTable = t : DataRow = r : DataCol = c : NewValue = v
        End Sub
    End Class

    Public Class DataRowEventArgs
        Inherits EventArgs
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property DataRow As DataRow

        Friend Sub New(t As DataTable, r As DataRow)
            DataTable = t : DataRow = r
        End Sub
    End Class

    ''' <summary>For PrepareEdit, StartEdit and AfterEdit.</summary>
    Public Class RowColEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Row As Row
        Public ReadOnly Property Col As Col
        Public Property Cancel As Boolean

        Friend Sub New(t As Table, r As Row, c As Col)
            Table = t : Row = r : Col = c
        End Sub

        Public ReadOnly Property Form As WinForm.Form
            Get
                Return Host.FormOfTable(Table)
            End Get
        End Property
    End Class

    Public Class ChangeEditEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Col As Col
        Public ReadOnly Property Text As String

        Friend Sub New(t As Table, c As Col, text As String)
            Table = t : Col = c : Me.Text = text
        End Sub

        Public ReadOnly Property Form As WinForm.Form
            Get
                Return Host.FormOfTable(Table)
            End Get
        End Property
    End Class

    Public Class KeyPressEditEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Col As Col
        Public ReadOnly Property KeyChar As Char

        Friend Sub New(t As Table, c As Col, ch As Char)
            Table = t : Col = c : KeyChar = ch
        End Sub
    End Class

    Public Class KeyEditEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Col As Col
        Public ReadOnly Property KeyCode As SWF.Keys
        Public Property Cancel As Boolean

        Friend Sub New(t As Table, c As Col, k As SWF.Keys)
            Table = t : Col = c : KeyCode = k
        End Sub
    End Class

    Public Class CellClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Form As WinForm.Form
        Public ReadOnly Property Col As Col
        Public ReadOnly Property Row As Row

        Friend Sub New(t As Table, f As WinForm.Form, c As Col, r As Row)
            Table = t : Form = f : Col = c : Row = r
        End Sub
    End Class

    ''' <summary>DrawCell: Style names a user style of the data table; Text replaces the cell's text; StartDraw/Graphics/EndDraw paint it.</summary>
    Public Class DrawCellEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table
        Public ReadOnly Property Col As Col
        Public ReadOnly Property Row As Row
        Public Property Style As String
        Private _text As String
        Private _textSet As Boolean
        Private _drawing As Boolean
        Private _drawn As Boolean
        Private ReadOnly Paint As SWF.DataGridViewCellPaintingEventArgs

        Friend Sub New(t As Table, c As Col, r As Row, p As SWF.DataGridViewCellPaintingEventArgs)
            Table = t : Col = c : Row = r : Paint = p
            _text = If(p Is Nothing, "", p.FormattedValue & "")
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                _textSet = True
            End Set
        End Property

        Public ReadOnly Property X As Integer
            Get
                Return Paint.CellBounds.X
            End Get
        End Property

        Public ReadOnly Property Y As Integer
            Get
                Return Paint.CellBounds.Y
            End Get
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return Paint.CellBounds.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return Paint.CellBounds.Height
            End Get
        End Property

        Public ReadOnly Property Graphics As Graphics
            Get
                Return Paint.Graphics
            End Get
        End Property

        ''' <summary>Paints the cell's background (in its style) and text, ready for the handler's own drawing.</summary>
        Public Sub StartDraw()
            ApplyStyle()
            Paint.PaintBackground(Paint.ClipBounds, False)
            Paint.Paint(Paint.ClipBounds, SWF.DataGridViewPaintParts.Border)
            PaintText()
            _drawing = True
        End Sub

        Public Sub EndDraw()
            _drawing = False
            _drawn = True
            Paint.Handled = True
        End Sub

        Private Sub ApplyStyle()
            Dim st As Tuple(Of Color, Color) = Nothing
            If Style IsNot Nothing AndAlso Table.DataTable.UserStyles.TryGetValue(Style, st) Then
                Paint.CellStyle.BackColor = st.Item1
                Paint.CellStyle.ForeColor = st.Item2
            End If
        End Sub

        Private Sub PaintText()
            SWF.TextRenderer.DrawText(Paint.Graphics, _text, Paint.CellStyle.Font, Paint.CellBounds, Paint.CellStyle.ForeColor,
                                      SWF.TextFormatFlags.VerticalCenter Or SWF.TextFormatFlags.Left Or SWF.TextFormatFlags.EndEllipsis)
        End Sub

        ''' <summary>After the handler: a style or replaced text is painted here unless the handler drew the cell itself.</summary>
        Friend Sub Finish()
            If _drawn OrElse Paint Is Nothing Then Return
            ApplyStyle()
            If _textSet Then
                Paint.PaintBackground(Paint.ClipBounds, False)
                Paint.Paint(Paint.ClipBounds, SWF.DataGridViewPaintParts.Border)
                PaintText()
                Paint.Handled = True
            End If
        End Sub
    End Class

    Public Class FormEventArgs
        Inherits EventArgs
        Public ReadOnly Property Form As WinForm.Form

        Friend Sub New(f As WinForm.Form)
            Form = f
        End Sub
    End Class

    Public Class ControlEventArgs
        Inherits EventArgs
        Public ReadOnly Property Form As WinForm.Form

        Friend Sub New(f As WinForm.Form)
            Form = f
        End Sub
    End Class

    Public Class ControlKeyEventArgs
        Inherits ControlEventArgs
        Public ReadOnly Property KeyCode As SWF.Keys

        Friend Sub New(f As WinForm.Form, k As SWF.Keys)
            MyBase.New(f)
            KeyCode = k
        End Sub
    End Class

    Public Class TreeViewEventArgs
        Inherits ControlEventArgs

        Friend Sub New(f As WinForm.Form)
            MyBase.New(f)
        End Sub
    End Class

    Public Class TabPageChangingEventArgs
        Inherits ControlEventArgs
        Public Property Cancel As Boolean

        Friend Sub New(f As WinForm.Form)
            MyBase.New(f)
        End Sub
    End Class

    Public Class DropDownClosedEventArgs
        Inherits FormEventArgs
        Public ReadOnly Property Selected As Boolean

        Friend Sub New(f As WinForm.Form, selected As Boolean)
            MyBase.New(f)
            Me.Selected = selected
        End Sub
    End Class

    Public Class StripItemEventArgs
        Inherits FormEventArgs
        Public ReadOnly Property StripItem As WinForm.StripItem

        Friend Sub New(f As WinForm.Form, item As WinForm.StripItem)
            MyBase.New(f)
            StripItem = item
        End Sub
    End Class

    Public Class TableEventArgs
        Inherits EventArgs
        Public ReadOnly Property Table As Table

        Friend Sub New(t As Table)
            Table = t
        End Sub
    End Class

    Public Class ContextMenuEventArgs
        Inherits EventArgs
    End Class

    Public Class ContextCommandEventArgs
        Inherits EventArgs
    End Class

    Public Class ContextCommandMenuEventArgs
        Inherits EventArgs
        Public ReadOnly Property CommandMenu As RibbonMenu.ContextCommandMenu

        Friend Sub New(m As RibbonMenu.ContextCommandMenu)
            CommandMenu = m
        End Sub
    End Class

    Public Class RibbonButtonEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonCheckBoxEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonGroupEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonMenuButtonEventArgs
        Inherits EventArgs
        Public ReadOnly Property MenuButton As RibbonMenu.MenuButton

        Friend Sub New(m As RibbonMenu.MenuButton)
            MenuButton = m
        End Sub
    End Class

    Public Class RibbonSplitButtonEventArgs
        Inherits EventArgs
        Public ReadOnly Property SplitButton As RibbonMenu.SplitButton

        Friend Sub New(s As RibbonMenu.SplitButton)
            SplitButton = s
        End Sub
    End Class

    Public Class RibbonToggleButtonEventArgs
        Inherits EventArgs
        Public ReadOnly Property ToggleButton As RibbonMenu.ToggleButton

        Friend Sub New(t As RibbonMenu.ToggleButton)
            ToggleButton = t
        End Sub
    End Class

End Namespace

Namespace C1.Win.C1FlexGrid
    Public Enum HighLightEnum
        Never
        Always
        WithFocus
    End Enum
End Namespace
