' Shows a grid of buttons, one per entry in Values, sized to fit the client area, and stores the
' key of the clicked entry in Value. Callers must set Values, and OneColumn if wanted, before the
' form loads, because the Load handler builds every button from them. When there are more entries
' than grid cells, the buttons go into a scrolling panel. A bottom button then pages through that
' panel, using the total content height kept in the panel's Tag.
Imports System.ComponentModel
Public Class ButtonSelectForm
    Private mValues As Dictionary(Of Integer, String)
    Private mValue As Integer

    Private mOneColumn as boolean

    Public Property OneColumn as boolean
        Get
            Return mOneColumn
        End Get
        Set (Value as boolean)
            mOneColumn = value
        End Set
    End Property

    Public Property Values() As Dictionary(Of Integer, String)
        Get
            Return mValues
        End Get
        Set(ByVal value As Dictionary(Of Integer, String))
            mValues = value
        End Set
    End Property
    Public ReadOnly Property Value() As Integer
        Get
            Return mValue
        End Get
    End Property

    Private Sub ButtonSelectForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = System.Windows.Forms.Keys.Down Then
        End If
    End Sub

    Private Sub ButtonSelectForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' With nothing to show, the form closes at once and Value stays 0.
        If mValues Is Nothing OrElse mValues.Count = 0 Then
            Close()
        Else


            Dim cols As Integer
            Dim height As Integer
            Dim width As Integer

            ' One row per 60 pixels, and CInt rounds (269 / 60 = 4.48 gives 4 rows).
            Dim rows As Integer = CInt(Me.ClientSize.Height / 60)

            If mOneColumn then 
                 cols = 1
            Else
            ' Columns are about 100 pixels wide; for example, a 240-wide client gives CInt(2.4) =
            ' 2 columns of 120.
            cols = CInt(Me.ClientSize.Width / 100)
            End If
            width = CInt(Me.ClientSize.Width / cols)
            height = CInt(Me.ClientSize.Height / rows)
            Dim parent As Control = Me
            Dim pnl As Panel = Nothing
            ' On overflow, the scrolling panel takes rows-1 rows and the last row holds the
            ' page-down button. The buttons narrow to leave room for the vertical scrollbar.
            If mValues.Count > cols * rows Then
                pnl = New Panel
                pnl.AutoScroll = True
                width = CInt((Me.ClientSize.Width - CEFunctions.GetSystemMetrics(CEFunctions.SystemMetric.SM_CXVSCROLL)) / cols)
                pnl.Height = (rows - 1) * height
                pnl.Width = Me.Width
                Me.Controls.Add(pnl)
                parent = pnl
                Dim pnldn As New Button
                pnldn.Top = pnl.Bottom
                pnldn.Height = height
                pnldn.Width = Me.Width
                pnldn.Text = "* Neste side * "
                ' The page-down button finds its panel through Tag.
                pnldn.Tag = pnl
                AddHandler pnldn.Click, AddressOf PageDownClick
                Me.Controls.Add(pnldn)

            End If
            Dim x As Integer = 0
            Dim y As Integer = 0
            ' Buttons fill each row left to right, in the dictionary's enumeration order.
            For Each kv As KeyValuePair(Of Integer, String) In mValues
                Dim buttonNow As New Button
                buttonNow.Text = kv.Value
                buttonNow.Tag = kv.Key
                buttonNow.Width = width
                buttonNow.Height = height
                buttonNow.Top = y * height
                buttonNow.Left = x * width
                ' DialogResult OK ends a modal ShowDialog after ButtonClick stores the key.
                buttonNow.DialogResult = DialogResult.OK
                CEFunctions.SetButtonStyle(buttonNow)
                AddHandler buttonNow.Click, AddressOf ButtonClick
                parent.Controls.Add(buttonNow)
                x += 1
                If x = cols Then
                    x = 0
                    y += 1
                End If

            Next
            ' Tag holds the panel's content height, and a partly filled last row counts as a full
            ' row. For example, 7 entries in 2 columns end with y=3 and x=1, giving 4 rows of
            ' height.
            If Not pnl Is Nothing Then
                If x = 0 Then
                    pnl.Tag = y * height
                Else
                    pnl.Tag = (y + 1) * height
                End If
            End If
        End If

    End Sub
    Private Sub ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        mValue = CInt(btn.Tag)
    End Sub
    Private Sub PageDownClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim btn As Button = CType(sender, Button)
        Dim pnl As Panel = CType(btn.Tag, Panel)
        ' AutoScrollPosition reads back negative, hence the negations. At the bottom the panel
        ' wraps back to the top; otherwise it scrolls down by one panel height.
        Dim maxOffset As Integer = CInt(pnl.Tag - pnl.Height)
        If -pnl.AutoScrollPosition.Y = maxOffset Then
            pnl.AutoScrollPosition = New Point(0, 0)
        Else
            pnl.AutoScrollPosition = New Point(0, 0 - pnl.AutoScrollPosition.Y + pnl.Height)

        End If
    End Sub
End Class
