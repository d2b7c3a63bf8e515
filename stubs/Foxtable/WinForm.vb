' Stand-in of the host: the project's forms and their controls (WinForm.*), each wrapping a
' System.Windows.Forms control. A form is built from its definition Forms/<name>.txt in the
' project folder: one line a control, "name <TAB> kind <TAB> handlers [<TAB> caption [<TAB> table.column]]",
' the form itself named "*" (kind Form, or Modal for a form whose Open returns once it is closed);
' the last field binds a text box to a column (see Entry.vb), or names the host table a grid shows.
' A handler "Event_id" is raised into the part that Project.ini names as FormEvents.
Imports System.IO
Imports SWF = System.Windows.Forms

Namespace Foxtable.WinForm

    Partial Public Class Form
        Public ReadOnly Property Name As String
        Public Property BaseForm As SWF.Form
        Private ReadOnly _controls As New ControlCollection
        Private ReadOnly formHandlers As New List(Of String)
        ''' <summary>Whether the controls are made and not yet spent by a closed window.</summary>
        Private built As Boolean

        ''' <summary>The form's controls; made from the definition when first reached, also while the form is closed.</summary>
        Public ReadOnly Property Controls As ControlCollection
            Get
                If Not built Then MakeControls()
                Return _controls
            End Get
        End Property
        Private _text As String

        Public Sub New(ByVal name As String)
            Me.Name = name
            _text = name
        End Sub

        Public ReadOnly Property Opened As Boolean
            Get
                Return BaseForm IsNot Nothing AndAlso Not BaseForm.IsDisposed
            End Get
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
                If Opened Then BaseForm.Text = value
            End Set
        End Property

        ''' <summary>Raises a handler of the form's part, if the definition binds one for this event.</summary>
        Friend Function Raise(ByVal handlers As IEnumerable(Of String), ByVal eventName As String, ByVal e As Object) As Boolean
            Dim done As Boolean = False
            For Each h As String In handlers
                If h.StartsWith(eventName & "_", StringComparison.OrdinalIgnoreCase) Then
                    done = Host.Raise("FormEvents", h, e) Or done
                End If
            Next
            Return done
        End Function

        ''' <summary>Opens the form, its own tables laid afresh (a form open already is shown); the position arguments
        ''' are the code's and change nothing here.</summary>
        Public Sub Open(Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1)
            GlobalProperties.Forms.OpenLog.Add(Name)
            If Opened Then
                If Not BaseForm.Visible Then BaseForm.Show()
                BaseForm.Activate()
                Return
            End If
            If Not built Then MakeControls()
            For Each g As TableGrid In _controls.OfType(Of TableGrid)()
                If g.Grid.Name = Name & "_" & g.Name Then DataModel.Lay(g.Grid.DataTable)
            Next
            Build()
            Raise(formHandlers, "BeforeLoad", New FormEventArgs(Me))
            If Modal Then
                ShowModal()
                Return
            End If
            BaseForm.Show()
            Raise(formHandlers, "AfterLoad", New FormEventArgs(Me))
        End Sub

        Public Sub Show()
            Open()
        End Sub

        Public Sub Close()
            If Opened Then BaseForm.Close()
        End Sub

        ''' <summary>Makes the controls that the form's definition lists, with the handlers bound to them.</summary>
        Private Sub MakeControls()
            _controls.Clear()
            formHandlers.Clear()
            built = True
            Dim def As String = Path.Combine(FileSystem.Map(ProjectPath), "Forms", Name & ".txt")
            If Not File.Exists(def) Then Return
            For Each line As String In File.ReadAllLines(def)
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim p() As String = line.Split(ControlChars.Tab)
                Dim handlers() As String = If(p.Length > 2, p(2).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), New String() {})
                If p(0) = "*" Then
                    Modal = p(1).Trim() = "Modal"
                    formHandlers.AddRange(handlers.Select(Function(h) h.Trim()))
                    Continue For
                End If
                Dim bound As String = If(p.Length > 4, p(4).Trim(), "")
                Dim c As Control = If(p(1).Trim() = "Table" AndAlso bound <> "", New TableGrid(p(0).Trim(), Me, bound), Control.Create(p(1).Trim(), p(0).Trim(), Me))
                c.Handlers.AddRange(handlers.Select(Function(h) h.Trim()))
                If p.Length > 3 AndAlso p(3).Trim() <> "" Then c.BaseControl.Text = p(3).Trim()
                If bound <> "" AndAlso TypeOf c Is TextBox Then CType(c, TextBox).Bind(bound)
                Dim list As String = If(p.Length > 5, p(5).Trim(), "")
                If TypeOf c Is RadioButton Then
                    CType(c, RadioButton).Group = list
                ElseIf list <> "" AndAlso TypeOf c Is ComboBox Then
                    CType(c, ComboBox).ComboList = list
                End If
                _controls.Add(c)
            Next
        End Sub

        ''' <summary>Makes the window and puts the controls on it; a closed window's controls are made anew at the next open.</summary>
        Private Sub Build()
            ' The window always opens 760 by 560, and its controls go into a FlowLayoutPanel in
            ' the order the definition lists them, so a control's Left or Top does not keep its
            ' place. The host's form puts each control where it was laid out when the form was
            ' designed.
            Dim f As New SWF.Form With {.Name = Name, .Text = _text, .Width = 760, .Height = 560, .StartPosition = SWF.FormStartPosition.CenterScreen}
            Dim panel As New SWF.FlowLayoutPanel With {.Dock = SWF.DockStyle.Fill, .AutoScroll = True}
            f.Controls.Add(panel)
            ' Radio buttons exclude each other within their group, as the host's do within the box they sit in.
            Dim groups As New Dictionary(Of String, SWF.FlowLayoutPanel)
            For Each c As Control In _controls
                Dim radio As RadioButton = TryCast(c, RadioButton)
                If radio Is Nothing Then
                    panel.Controls.Add(c.Container)
                    Continue For
                End If
                If Not groups.ContainsKey(radio.Group) Then
                    groups(radio.Group) = New SWF.FlowLayoutPanel With {.AutoSize = True}
                    panel.Controls.Add(groups(radio.Group))
                End If
                groups(radio.Group).Controls.Add(c.Container)
            Next
            AddHandler f.FormClosed, Sub(s, e) built = False
            ' The focus goes back to the window before, and so does the current table where it was one of this form's.
            Dim tableBefore As Foxtable.Table = CurrentTable
            AddHandler f.FormClosed, Sub(s, e)
                                         If _controls.OfType(Of TableGrid)().Any(Function(g) g.Grid Is CurrentTable) Then CurrentTable = tableBefore
                                     End Sub
            AddHandler f.FormClosing, Sub(s, e)
                                          Dim a As New FormEventArgs(Me)
                                          Raise(formHandlers, "BeforeClose", a)
                                          e.Cancel = a.Cancel
                                      End Sub
            AddHandler f.FormClosed, Sub(s, e) Raise(formHandlers, "AfterClose", New FormEventArgs(Me))
            If Host.MainWindow IsNot Nothing AndAlso Not Host.MainWindow.IsDisposed Then f.Owner = Host.MainWindow
            BaseForm = f
        End Sub
    End Class

    ''' <summary>A form's controls by name; an item is the control itself, reached late-bound as the code does.</summary>
    Public Class ControlCollection
        Implements IEnumerable(Of Control)
        Private ReadOnly items As New List(Of Control)

        Friend Sub Add(ByVal c As Control)
            items.Add(c)
        End Sub

        Friend Sub Clear()
            items.Clear()
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim c = items.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("控件 " & name & " 不存在")
                Return c
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return items(index)
            End Get
        End Property

        Public Function Contains(ByVal name As String) As Boolean
            Return items.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Control) Implements IEnumerable(Of Control).GetEnumerator
            Return items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A control of a form: its name, the wrapped control and the handlers bound to it.</summary>
    Partial Public Class Control
        Public ReadOnly Property Name As String
        Public ReadOnly Property Form As Form
        Public ReadOnly Property BaseControl As SWF.Control
        Friend ReadOnly Handlers As New List(Of String)
        Friend Container As SWF.Control

        Public Sub New(ByVal name As String, ByVal form As Form, ByVal base As SWF.Control)
            Me.Name = name
            Me.Form = form
            BaseControl = base
            base.Name = name
            Container = base
            AddHandler base.Click, Sub(s, e) Raise("Click", New ControlEventArgs(form, Me))
            AddHandler base.DoubleClick, Sub(s, e) Raise("DoubleClick", New ControlEventArgs(form, Me))
            AddHandler base.Enter, Sub(s, e) Raise("Enter", New ControlEventArgs(form, Me))
            AddHandler base.Leave, Sub(s, e) Raise("Leave", New ControlEventArgs(form, Me))
            AddHandler base.TextChanged, Sub(s, e) Raise("TextChanged", New ControlEventArgs(form, Me))
            AddHandler base.KeyDown, Sub(s, e)
                                         Dim a As New ControlKeyEventArgs(form, Me, e.KeyData)
                                         Raise("KeyDown", a)
                                         If a.Cancel Then e.Handled = True
                                     End Sub
            AddHandler base.MouseDown, Sub(s, e) Raise("MouseDown", New ControlMouseEventArgs(form, Me, e.X, e.Y))
            AddHandler base.Validating, Sub(s, e)
                                            Dim a As New ControlEventArgs(form, Me)
                                            Raise("Validating", a)
                                            e.Cancel = a.Cancel
                                        End Sub
        End Sub

        Friend Function Raise(ByVal eventName As String, ByVal e As Object) As Boolean
            Return Form.Raise(Handlers, eventName, e)
        End Function

        ''' <summary>Makes the control of a kind that a form definition names.</summary>
        Friend Shared Function Create(ByVal kind As String, ByVal name As String, ByVal form As Form) As Control
            Dim t As Type = GetType(Control).Assembly.GetType("Foxtable.WinForm." & If(kind = "Table", "TableGrid", kind), False, True)
            If t Is Nothing Then Throw New ArgumentException("控件类型 " & kind & " 不存在")
            Return CType(Activator.CreateInstance(t, name, form), Control)
        End Function

        Public Overridable Property Text As String
            Get
                Return BaseControl.Text
            End Get
            Set(ByVal value As String)
                BaseControl.Text = value
            End Set
        End Property

        ''' <summary>The control's value; for a plain control its text.</summary>
        Public Overridable Property Value As Object
            Get
                Return If(Text = "", Nothing, Text)
            End Get
            Set(ByVal v As Object)
                Text = If(v Is Nothing, "", CStr(v))
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return BaseControl.Enabled
            End Get
            Set(ByVal v As Boolean)
                BaseControl.Enabled = v
            End Set
        End Property

        ''' <summary>Whether the control is set to show (the host's own flag, not whether its form is on screen).</summary>
        Public Property Visible As Boolean
            Get
                Return Container.Visible OrElse Not Form.Opened OrElse Not Form.BaseForm.Visible
            End Get
            Set(ByVal v As Boolean)
                Container.Visible = v
            End Set
        End Property

        Public Property Font As System.Drawing.Font
            Get
                Return BaseControl.Font
            End Get
            Set(ByVal v As System.Drawing.Font)
                BaseControl.Font = v
            End Set
        End Property

        Public Property ForeColor As System.Drawing.Color
            Get
                Return BaseControl.ForeColor
            End Get
            Set(ByVal v As System.Drawing.Color)
                BaseControl.ForeColor = v
            End Set
        End Property

        Public Property BackColor As System.Drawing.Color
            Get
                Return BaseControl.BackColor
            End Get
            Set(ByVal v As System.Drawing.Color)
                BaseControl.BackColor = v
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return BaseControl.Width
            End Get
            Set(ByVal v As Integer)
                BaseControl.Width = v
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return BaseControl.Height
            End Get
            Set(ByVal v As Integer)
                BaseControl.Height = v
            End Set
        End Property

        Public Property Left As Integer
            Get
                Return BaseControl.Left
            End Get
            Set(ByVal v As Integer)
                BaseControl.Left = v
            End Set
        End Property

        Public Property Top As Integer
            Get
                Return BaseControl.Top
            End Get
            Set(ByVal v As Integer)
                BaseControl.Top = v
            End Set
        End Property

        Public ReadOnly Property Focused As Boolean
            Get
                Return BaseControl.Focused
            End Get
        End Property

        Public Sub [Select]()
            BaseControl.Select()
        End Sub

        Public Sub Focus()
            BaseControl.Focus()
        End Sub
    End Class

    Public Class Label
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.Label With {.AutoSize = True, .Text = name})
        End Sub
    End Class

    Public Class Button
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.Button With {.Text = name, .AutoSize = True})
        End Sub
        Public Sub PerformClick()
            Raise("Click", New ControlEventArgs(Form, Me))
        End Sub
    End Class

    ''' <summary>A text box; BindingField binds it to "table.column" of a grid's current row.</summary>
    Partial Public Class TextBox
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            Me.New(name, form, New SWF.TextBox With {.Width = 160})
        End Sub
        Public Sub New(ByVal name As String, ByVal form As Form, ByVal base As SWF.Control)
            MyBase.New(name, form, base)
            AddHandler base.TextChanged, Sub(s, e) Raise("ValueChanged", New ControlEventArgs(form, Me))
        End Sub
        Public Property MaxLength As Integer
            Get
                Return If(TypeOf BaseControl Is SWF.TextBoxBase, CType(BaseControl, SWF.TextBoxBase).MaxLength, 0)
            End Get
            Set(ByVal v As Integer)
                If TypeOf BaseControl Is SWF.TextBoxBase Then CType(BaseControl, SWF.TextBoxBase).MaxLength = v
            End Set
        End Property
        Public Property PasswordChar As Char
            Get
                Return CType(BaseControl, SWF.TextBox).PasswordChar
            End Get
            Set(ByVal v As Char)
                CType(BaseControl, SWF.TextBox).PasswordChar = v
            End Set
        End Property
        Public Property SelectedText As String
            Get
                Return CType(BaseControl, SWF.TextBoxBase).SelectedText
            End Get
            Set(ByVal v As String)
                CType(BaseControl, SWF.TextBoxBase).SelectedText = v
            End Set
        End Property
        ''' <summary>
        ''' ReadOnly_ and Multiline are only kept here: the wrapped box stays editable and on one
        ''' line whatever they are set to, while the host's text box turns read-only or takes
        ''' several lines by them.
        ''' </summary>
        Public Property ReadOnly_ As Boolean
        Public Property BinDingField2 As String
        Public Property Multiline As Boolean
        ''' <summary>Writes the box's value into the cell it is bound to.</summary>
        Public Sub WriteValue()
            If BindingField IsNot Nothing Then WriteBound()
        End Sub
    End Class

    ''' <summary>A drop-down list; ComboList holds its items, "a|b|c". A pick from the list raises
    ''' ValueChanged as typing does, also where Mono raises no TextChanged for it (the box's own text
    ''' already held the item, as after the box was cleared).</summary>
    Public Class ComboBox
        Inherits TextBox
        ''' <summary>The text that ValueChanged was last raised for.</summary>
        Private raisedText As String = ""
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.ComboBox With {.Width = 160})
            AddHandler Box.TextChanged, Sub(s, e)
                                            raisedText = Box.Text
                                            ' As on Windows, a text that is not the selected item leaves no item selected, so that
                                            ' picking that item again is a change (Mono keeps the index; its field is set here).
                                            If Box.SelectedIndex >= 0 AndAlso Box.Text <> Box.GetItemText(Box.Items(Box.SelectedIndex)) Then SelectedField.SetValue(Box, -1)
                                        End Sub
            AddHandler Box.SelectedIndexChanged, Sub(s, e)
                                                     If Box.Text = raisedText Then Return
                                                     raisedText = Box.Text
                                                     Raise("ValueChanged", New ControlEventArgs(form, Me))
                                                 End Sub
        End Sub
        Private Shared ReadOnly SelectedField As Reflection.FieldInfo = GetType(SWF.ComboBox).GetField("selected_index", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Protected ReadOnly Property Box As SWF.ComboBox
            Get
                Return CType(BaseControl, SWF.ComboBox)
            End Get
        End Property
        Public Property ComboList As String
            Get
                Return String.Join("|", Box.Items.Cast(Of Object)().Select(Function(x) CStr(x)))
            End Get
            Set(ByVal v As String)
                Box.Items.Clear()
                If Not String.IsNullOrEmpty(v) Then Box.Items.AddRange(v.Split("|"c))
            End Set
        End Property
        Public Property SelectedIndex As Integer
            Get
                Return Box.SelectedIndex
            End Get
            Set(ByVal v As Integer)
                Box.SelectedIndex = v
            End Set
        End Property
        Public ReadOnly Property SelectedText As String
            Get
                Return Box.Text
            End Get
        End Property
        Public ReadOnly Property Items As SWF.ComboBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property
        Public Property DropDownStyle As SWF.ComboBoxStyle
            Get
                Return Box.DropDownStyle
            End Get
            Set(ByVal v As SWF.ComboBoxStyle)
                Box.DropDownStyle = v
            End Set
        End Property
    End Class

    ''' <summary>A drop-down of numbers: its Value is a Double, Nothing while empty.</summary>
    Public Class NumericComboBox
        Inherits ComboBox
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form)
        End Sub
        Public Overrides Property Value As Object
            Get
                Return If(IsNumeric(Text), CObj(CDbl(Text)), Nothing)
            End Get
            Set(ByVal v As Object)
                Text = If(v Is Nothing, "", CStr(v))
            End Set
        End Property
    End Class

    ''' <summary>A drop-down whose items are ticked; its Value is the ticked items, "a,b".</summary>
    Public Class CheckedComboBox
        Inherits ComboBox
        ''' <summary>
        ''' In this class the items carry no tick boxes, and Value comes unchanged from ComboBox as
        ''' the box's text, while the host's checked combo box lets several items be ticked.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form)
        End Sub
    End Class

    Public Class CheckBox
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            Me.New(name, form, New SWF.CheckBox With {.Text = name, .AutoSize = True})
        End Sub
        Protected Sub New(ByVal name As String, ByVal form As Form, ByVal base As SWF.Control)
            MyBase.New(name, form, base)
            If TypeOf base Is SWF.CheckBox Then AddHandler CType(base, SWF.CheckBox).CheckedChanged, Sub(s, e) Raise("CheckedChanged", New ControlEventArgs(form, Me))
            If TypeOf base Is SWF.RadioButton Then AddHandler CType(base, SWF.RadioButton).CheckedChanged, Sub(s, e) Raise("CheckedChanged", New ControlEventArgs(form, Me))
        End Sub
        Public Overridable Property Checked As Boolean
            Get
                Return CType(BaseControl, SWF.CheckBox).Checked
            End Get
            Set(ByVal v As Boolean)
                CType(BaseControl, SWF.CheckBox).Checked = v
            End Set
        End Property
        Public Overrides Property Value As Object
            Get
                Return Checked
            End Get
            Set(ByVal v As Object)
                Checked = CBool(v)
            End Set
        End Property
    End Class

    Public Class RadioButton
        Inherits CheckBox
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.RadioButton With {.Text = name, .AutoSize = True})
        End Sub
        ''' <summary>The group its form definition names.</summary>
        Friend Group As String = ""
        Public Overrides Property Checked As Boolean
            Get
                Return CType(BaseControl, SWF.RadioButton).Checked
            End Get
            Set(ByVal v As Boolean)
                CType(BaseControl, SWF.RadioButton).Checked = v
            End Set
        End Property
    End Class

    ''' <summary>A date box: its Value is a Date, Nothing while empty. As the host's, it holds an empty
    ''' value: the Delete key empties it, and so does the empty date (a Date that is Nothing).</summary>
    Public Class DateTimePicker
        Inherits Control
        Private empty As Boolean = True
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.DateTimePicker With {.Format = SWF.DateTimePickerFormat.Short, .Width = 120})
            AddHandler CType(BaseControl, SWF.DateTimePicker).ValueChanged, Sub(s, e)
                                                                               empty = False
                                                                               Raise("ValueChanged", New ControlEventArgs(form, Me))
                                                                           End Sub
            AddHandler BaseControl.KeyDown, Sub(s, e) If e.KeyCode = SWF.Keys.Delete OrElse e.KeyCode = SWF.Keys.Back Then Value = Nothing
        End Sub
        Public Overrides Property Value As Object
            Get
                If empty Then Return Nothing
                Return CType(BaseControl, SWF.DateTimePicker).Value.Date
            End Get
            Set(ByVal v As Object)
                If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") OrElse (TypeOf v Is Date AndAlso CDate(v) = Nothing) Then
                    empty = True
                    Raise("ValueChanged", New ControlEventArgs(Form, Me))
                Else
                    empty = False
                    Dim d As Date = CDate(v)
                    If CType(BaseControl, SWF.DateTimePicker).Value = d Then
                        Raise("ValueChanged", New ControlEventArgs(Form, Me))
                    Else
                        CType(BaseControl, SWF.DateTimePicker).Value = d
                    End If
                End If
            End Set
        End Property
    End Class

    Public Class ListBox
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            Me.New(name, form, New SWF.ListBox With {.Width = 160, .Height = 120})
        End Sub
        Protected Sub New(ByVal name As String, ByVal form As Form, ByVal base As SWF.ListBox)
            MyBase.New(name, form, base)
            AddHandler base.SelectedIndexChanged, Sub(s, e) Raise("SelectedIndexChanged", New ControlEventArgs(form, Me))
        End Sub
        Protected ReadOnly Property Box As SWF.ListBox
            Get
                Return CType(BaseControl, SWF.ListBox)
            End Get
        End Property
        ''' <summary>The items, "a|b|c"; a list read from a file, one item a line (MailList's "\ra\rb"), gives its lines.</summary>
        Public Property ComboList As String
            Get
                Return String.Join("|", Box.Items.Cast(Of Object)().Select(Function(x) CStr(x)))
            End Get
            Set(ByVal v As String)
                Box.Items.Clear()
                ' Items are separated by "|" or by line breaks (the code's lists are built either way).
                If Not String.IsNullOrEmpty(v) Then Box.Items.AddRange(v.Split(New Char() {"|"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
            End Set
        End Property
        Public ReadOnly Property Items As SWF.ListBox.ObjectCollection
            Get
                Return Box.Items
            End Get
        End Property
        Public Property SelectedIndex As Integer
            Get
                Return Box.SelectedIndex
            End Get
            Set(ByVal v As Integer)
                Box.SelectedIndex = v
            End Set
        End Property
        Public ReadOnly Property SelectedText As String
            Get
                Return If(Box.SelectedItem Is Nothing, "", CStr(Box.SelectedItem))
            End Get
        End Property
        Public Overrides Property Value As Object
            Get
                Return Box.SelectedItem
            End Get
            Set(ByVal v As Object)
                Box.SelectedItem = v
            End Set
        End Property
    End Class

    Public Class CheckedListBox
        Inherits ListBox
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.CheckedListBox With {.Width = 160, .Height = 120, .CheckOnClick = True})
        End Sub
        Public Function GetItemChecked(ByVal index As Integer) As Boolean
            Return CType(BaseControl, SWF.CheckedListBox).GetItemChecked(index)
        End Function
        Public Sub SetItemChecked(ByVal index As Integer, ByVal value As Boolean)
            CType(BaseControl, SWF.CheckedListBox).SetItemChecked(index, value)
        End Sub
        ''' <summary>The ticked items, "a,b".</summary>
        Public Overrides Property Value As Object
            Get
                Return String.Join(",", CType(BaseControl, SWF.CheckedListBox).CheckedItems.Cast(Of Object)().Select(Function(x) CStr(x)))
            End Get
            Set(ByVal v As Object)
                Dim wanted() As String = If(CStr(v), "").Split(","c)
                For i As Integer = 0 To Box.Items.Count - 1
                    SetItemChecked(i, wanted.Contains(CStr(Box.Items(i))))
                Next
            End Set
        End Property
    End Class

    Public Class Panel
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.Panel With {.Width = 10, .Height = 10})
        End Sub
    End Class

    Public Class GroupBox
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.GroupBox With {.Text = name, .Width = 10, .Height = 10})
        End Sub
    End Class

    Public Class PictureBox
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.PictureBox With {.Width = 120, .Height = 90})
        End Sub
        Public Property Image As System.Drawing.Image
            Get
                Return CType(BaseControl, SWF.PictureBox).Image
            End Get
            Set(ByVal v As System.Drawing.Image)
                CType(BaseControl, SWF.PictureBox).Image = v
            End Set
        End Property
        ''' <summary>
        ''' ImageFile is only kept: no file is read into Image here, while the host's picture box
        ''' loads and shows the named picture.
        ''' </summary>
        Public Property ImageFile As String
    End Class

    ''' <summary>A page of a tab control or a navigation bar: only its Enabled and Text matter here.</summary>
    Public Class Page
        Public Property Name As String
        Public Property Text As String
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
    End Class

    Public Class TabPage
        Inherits Page
    End Class

    Public Class TabControl
        Inherits Control
        Public ReadOnly Property TabPages As New List(Of TabPage)
        Public Sub New(ByVal name As String, ByVal form As Form)
            ' Here the tab control is only a label showing its name, and it always starts with
            ' eight pages named TabPage1 to TabPage8, whatever the definition says. A page's Text,
            ' Enabled and Visible are only kept, and turning pages shows or hides nothing, while
            ' the host's tab control shows one tab per designed page with that page's own
            ' controls.
            MyBase.New(name, form, New SWF.Label With {.Text = name, .AutoSize = True})
            For i As Integer = 0 To 7
                TabPages.Add(New TabPage With {.Name = "TabPage" & (i + 1)})
            Next
        End Sub
        Private _selectedIndex As Integer
        ''' <summary>The page shown; turning to another page raises SelectedIndexChanged.</summary>
        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(ByVal v As Integer)
                If v = _selectedIndex Then Return
                _selectedIndex = v
                Raise("SelectedIndexChanged", New ControlEventArgs(Form, Me))
            End Set
        End Property
    End Class

    Public Class NavBar
        Inherits Control
        Public ReadOnly Property NavPages As New List(Of Page)
        Public Sub New(ByVal name As String, ByVal form As Form)
            ' Like TabControl here, the navigation bar is only a label with eight pages named
            ' NavPage1 to NavPage8. Its SelectedIndex is only kept, raising no event and showing
            ' nothing, while the host's bar shows its designed pages.
            MyBase.New(name, form, New SWF.Label With {.Text = name, .AutoSize = True})
            For i As Integer = 0 To 7
                NavPages.Add(New Page With {.Name = "NavPage" & (i + 1)})
            Next
        End Sub
        Public Property SelectedIndex As Integer
    End Class

    Partial Public Class SplitContainer
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            ' The split container is a plain empty panel: SplitterDistance, IsSplitterFixed and
            ' the two Collapsed flags are only kept and change nothing on screen, while the host's
            ' split container moves its splitter and folds its panels by them.
            MyBase.New(name, form, New SWF.Panel With {.Width = 10, .Height = 10})
        End Sub
        Public Property SplitterDistance As Integer
        Public Property IsSplitterFixed As Boolean
        Public Property Panel1Collapsed As Boolean
        Public Property Panel2Collapsed As Boolean
    End Class

    Public Class ProgressBar
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.ProgressBar With {.Width = 200})
        End Sub
        Public Property Minimum As Integer
        Public Property Maximum As Integer = 100
        Public Overrides Property Value As Object
            Get
                Return CType(BaseControl, SWF.ProgressBar).Value
            End Get
            Set(ByVal v As Object)
                Dim p = CType(BaseControl, SWF.ProgressBar)
                ' Minimum is only kept. Setting Value clamps it into 0 to Maximum of the wrapped
                ' bar, so a Minimum above 0 never takes effect and a Maximum below 1 is raised to
                ' 1, while the host's bar runs from Minimum to Maximum. For example, with Maximum
                ' 0, a Value of 5 shows as 1 of 1.
                p.Maximum = Math.Max(Maximum, 1)
                p.Value = Math.Max(0, Math.Min(CInt(v), p.Maximum))
            End Set
        End Property
    End Class

    ''' <summary>A grid (kind "Table"): shows the data table "form_name" and raises that table's grid events into its part.</summary>
    Partial Public Class TableGrid
        Inherits Control
        Private ReadOnly tableName As String
        Public Sub New(ByVal name As String, ByVal form As Form)
            Me.New(name, form, form.Name & "_" & name)
        End Sub
        ''' <summary>A grid showing a table: its own (Tables("form_name")), or one of the host's named on its line.</summary>
        Public Sub New(ByVal name As String, ByVal form As Form, ByVal shows As String)
            MyBase.New(name, form, New SWF.DataGridView With {.Width = 700, .Height = 260, .AutoGenerateColumns = True, .AllowUserToAddRows = False})
            tableName = shows
            If Not DataTables.Contains(tableName) Then DataTables.Add(New DataTable(tableName))
            Grid.Bind(CType(BaseControl, SWF.DataGridView))
        End Sub
        ''' <summary>The table the grid shows.</summary>
        Public ReadOnly Property Grid As Foxtable.Table
            Get
                Return Tables(tableName)
            End Get
        End Property
        Public ReadOnly Property Table As Foxtable.Table
            Get
                Return Grid
            End Get
        End Property
    End Class

    ''' <summary>A colour box: its Color (and Value) is the colour chosen.</summary>
    Public Class ColorComboBox
        Inherits Control
        Private _color As System.Drawing.Color = System.Drawing.Color.Black
        Public Sub New(ByVal name As String, ByVal form As Form)
            ' The box is a label painted in the colour, with no list to choose from, so Color
            ' changes only from code, and each set raises ValueChanged even when the colour is the
            ' same. The host's colour box lets the user pick a colour.
            MyBase.New(name, form, New SWF.Label With {.Width = 60, .Height = 20, .BackColor = System.Drawing.Color.Black})
        End Sub
        Public Property Color As System.Drawing.Color
            Get
                Return _color
            End Get
            Set(ByVal v As System.Drawing.Color)
                _color = v
                BaseControl.BackColor = v
                Raise("ValueChanged", New ControlEventArgs(Form, Me))
            End Set
        End Property
        Public Overrides Property Value As Object
            Get
                Return Color
            End Get
            Set(ByVal v As Object)
                Color = CType(v, System.Drawing.Color)
            End Set
        End Property
    End Class

    Public Class ColorLabel
        Inherits Label
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form)
        End Sub
    End Class

    ''' <summary>A bar of topic links; a link's click raises TopicLinkClick.</summary>
    Public Class TopicBar
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            ' The bar is a label showing its name and lists no links. A link is clicked only
            ' through ClickLink from code, while the host's topic bar lists its links for the user
            ' to click.
            MyBase.New(name, form, New SWF.Label With {.Text = name, .AutoSize = True})
        End Sub
        Public Sub ClickLink(ByVal link As Object)
            Raise("TopicLinkClick", New TopicLinkEventArgs(Form, Me, link))
        End Sub
    End Class

    ''' <summary>Shows the picture file that a "table.column" binding names for the current row.</summary>
    Public Class PictureViewer
        Inherits PictureBox
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form)
        End Sub
        ''' <summary>
        ''' BindingField is only kept and nothing reads it here, so no picture appears for the
        ''' current row, unlike the host's viewer.
        ''' </summary>
        Public Property BindingField As String
    End Class

    ''' <summary>A web page box: holds the address it is pointed at.</summary>
    Public Class WebBrowser
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.Label With {.Text = name, .AutoSize = True})
        End Sub
        ''' <summary>
        ''' The box is a label showing its name, and Address is only kept, so no page is fetched or
        ''' shown. The host's web browser control loads the address it is given.
        ''' </summary>
        Public Property Address As String
    End Class

    ''' <summary>A node of a tree view, over a System.Windows.Forms node; its Name is its own text unless set.</summary>
    Public Class TreeNode
        Public ReadOnly Base As SWF.TreeNode
        Public Sub New(ByVal node As SWF.TreeNode)
            Base = node
        End Sub
        Friend Shared Function Wrap(ByVal node As SWF.TreeNode) As TreeNode
            If node Is Nothing Then Return Nothing
            If TypeOf node.Tag Is TreeNode Then Return CType(node.Tag, TreeNode)
            Dim w As New TreeNode(node)
            node.Tag = w
            Return w
        End Function
        Public Property Name As String
            Get
                Return If(Base.Name = "", Base.Text, Base.Name)
            End Get
            Set(ByVal v As String)
                Base.Name = v
            End Set
        End Property
        Public Property Text As String
            Get
                Return Base.Text
            End Get
            Set(ByVal v As String)
                Base.Text = v
            End Set
        End Property
        Public Property Checked As Boolean
            Get
                Return Base.Checked
            End Get
            Set(ByVal v As Boolean)
                Base.Checked = v
            End Set
        End Property
        Public ReadOnly Property Level As Integer
            Get
                Return Base.Level
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Return Base.Index
            End Get
        End Property
        ''' <summary>The names from the root down, joined by "\".</summary>
        Public ReadOnly Property FullPath As String
            Get
                Return If(ParentNode Is Nothing, Name, ParentNode.FullPath & "\" & Name)
            End Get
        End Property
        Public ReadOnly Property ParentNode As TreeNode
            Get
                Return Wrap(Base.Parent)
            End Get
        End Property
        Public ReadOnly Property Nodes As TreeNodeCollection
            Get
                Return New TreeNodeCollection(Base.Nodes)
            End Get
        End Property
        Public Sub Remove()
            Base.Remove()
        End Sub
        Public Sub Expand()
            Base.Expand()
        End Sub
        Public Sub Collapse()
            Base.Collapse()
        End Sub
        Public Property Tag As Object
    End Class

    Public Class TreeNodeCollection
        Implements IEnumerable(Of TreeNode)
        Private ReadOnly nodes As SWF.TreeNodeCollection
        Public Sub New(ByVal n As SWF.TreeNodeCollection)
            nodes = n
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As TreeNode
            Get
                Return TreeNode.Wrap(nodes(index))
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal name As String) As TreeNode
            Get
                Return Me.FirstOrDefault(Function(n) n.Name = name)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return nodes.Count
            End Get
        End Property
        ''' <summary>
        ''' The image argument is ignored here, so added nodes show no picture, while the host shows
        ''' the named image beside the node.
        ''' </summary>
        Public Function Add(ByVal name As String, Optional ByVal text As String = Nothing, Optional ByVal image As String = Nothing) As TreeNode
            Dim n As SWF.TreeNode = nodes.Add(name, If(text, name))
            Return TreeNode.Wrap(n)
        End Function
        Public Function Contains(ByVal name As String) As Boolean
            Return Me.Any(Function(n) n.Name = name)
        End Function
        Public Sub Clear()
            nodes.Clear()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of TreeNode) Implements IEnumerable(Of TreeNode).GetEnumerator
            Return nodes.Cast(Of SWF.TreeNode)().Select(Function(n) TreeNode.Wrap(n)).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A tree view; BuildTree groups a table's rows into levels by columns.</summary>
    Partial Public Class TreeView
        Inherits Control
        Public Sub New(ByVal name As String, ByVal form As Form)
            MyBase.New(name, form, New SWF.TreeView With {.Width = 220, .Height = 260})
            AddHandler Tree.NodeMouseClick, Sub(s, e) Raise("NodeMouseClick", New TreeViewEventArgs(form, Me, TreeNode.Wrap(e.Node)))
            AddHandler Tree.NodeMouseDoubleClick, Sub(s, e) Raise("NodeMouseDoubleClick", New TreeViewEventArgs(form, Me, TreeNode.Wrap(e.Node)))
            AddHandler Tree.AfterSelect, Sub(s, e) Raise("AfterSelectNode", New TreeViewEventArgs(form, Me, TreeNode.Wrap(e.Node)))
            AddHandler Tree.AfterCheck, Sub(s, e) Raise("AfterCheckNode", New TreeViewEventArgs(form, Me, TreeNode.Wrap(e.Node)))
        End Sub
        Public ReadOnly Property Tree As SWF.TreeView
            Get
                Return CType(BaseControl, SWF.TreeView)
            End Get
        End Property
        Public ReadOnly Property Nodes As TreeNodeCollection
            Get
                Return New TreeNodeCollection(Tree.Nodes)
            End Get
        End Property
        Public Property CheckBoxes As Boolean
            Get
                Return Tree.CheckBoxes
            End Get
            Set(ByVal v As Boolean)
                Tree.CheckBoxes = v
            End Set
        End Property
        Public Property SelectedNode As TreeNode
            Get
                Return TreeNode.Wrap(Tree.SelectedNode)
            End Get
            Set(ByVal v As TreeNode)
                Tree.SelectedNode = If(v Is Nothing, Nothing, v.Base)
            End Set
        End Property
        Public Sub ExpandAll()
            Tree.ExpandAll()
        End Sub
        Public Sub CollapseAll()
            Tree.CollapseAll()
        End Sub
        ''' <summary>One level a column ("A|B|C"), from the rows of a data table.</summary>
        Public Sub BuildTree(ByVal dt As Object, ByVal levels As String, Optional ByVal filter As String = "", Optional ByVal sort As String = "")
            Tree.Nodes.Clear()
            Dim cols() As String = levels.Split("|"c)
            Dim table As System.Data.DataTable = If(TypeOf dt Is DataTable, CType(dt, DataTable).Base, CType(dt, System.Data.DataTable))
            For Each r As System.Data.DataRow In table.Select(If(filter, ""), If(sort, "").Replace(",", ", "))
                Dim parent As SWF.TreeNodeCollection = Tree.Nodes
                For Each c As String In cols
                    If r(c) Is DBNull.Value OrElse CStr(r(c)) = "" Then Exit For
                    Dim key As String = CStr(r(c))
                    Dim n As SWF.TreeNode = parent.Cast(Of SWF.TreeNode)().FirstOrDefault(Function(x) x.Text = key)
                    If n Is Nothing Then n = parent.Add(key, key)
                    parent = n.Nodes
                Next
            Next
        End Sub
    End Class

End Namespace
