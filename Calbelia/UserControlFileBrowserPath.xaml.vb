' Shows a path as a row of clickable breadcrumb labels and slides the row sideways under the mouse
' when it is wider than the control. Setting CurrentPath rebuilds the labels. Clicking a label
' sets the path to that label's prefix and raises PathChanged, which nothing else here raises.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Public Class UserControlFileBrowserPath

#Region "EVENTI"
    Public Event PathChanged(ByVal NewPath As String)
#End Region

    Private WithEvents myLabel As New Label

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property CurrentPath As String
        Get
            Return _CurrentPath
        End Get
        Set(ByVal value As String)
            _CurrentPath = value
            RefreshVisualPath()
        End Set
    End Property
    Private _CurrentPath As String

    ''' <summary>
    ''' For "C:\Users\x" it builds Computer (Tag ""), C: ("C:\"), Users ("C:\Users\") and x
    ''' ("C:\Users\x\"). CurrentPath must not be Nothing, because Split is called on it.
    ''' </summary>
    Private Sub RefreshVisualPath()
        Dim tag As String = String.Empty

        StackPanelPathList.Children.Clear()
        ' Zero duration jumps the row back to its starting offset at once.
        ScrollPath(0, 0)

        StackPanelPathList.Margin = New Thickness(3, 3, 3, 3)
        myLabel = New Label
        AddHandler myLabel.MouseDown, AddressOf ItemClick
        myLabel.Style = CType(Me.FindResource("LabelStylePath"), Style)
        myLabel.Content = "Computer"
        tag = ""
        myLabel.Tag = ""
        StackPanelPathList.Children.Add(myLabel)

        For Each item As String In CurrentPath.Split("\"c)
            ' An empty segment, from a trailing or doubled backslash, ends the row at that point.
            If item = String.Empty Then
                Exit For
            End If
            myLabel = New Label
            AddHandler myLabel.MouseDown, AddressOf ItemClick
            myLabel.Style = CType(Me.FindResource("LabelStylePath"), Style)
            myLabel.Content = item
            tag = tag & item & "\"
            myLabel.Tag = tag
            StackPanelPathList.Children.Add(myLabel)
        Next
    End Sub

    Private Sub ItemClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        CurrentPath = CType(sender, Label).Tag.ToString
        RefreshVisualPath()
        ' The path sent ends with a backslash, or is empty for Computer.
        RaiseEvent PathChanged(CurrentPath)
    End Sub

#Region "MOUSE MOVE"
    Private Sub LayoutRoot_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles LayoutRoot.MouseMove
        ' Overflow plus 20 pixels of slack. For a 500-wide row in a 300-wide root, difference is
        ' 220, the ratio is about 0.733, and the offset goes from -210 at x=0 to 10 at x=300.
        Dim difference As Integer = CInt(Me.StackPanelPathList.ActualWidth - LayoutRoot.ActualWidth + 20)

        If difference <= 0 Then
            ScrollPath(0, 0)
        Else
            Dim percentualeDifferenza As Double = difference / LayoutRoot.ActualWidth
            Dim valore As Integer
            Dim mousePosition As Integer = CInt(e.GetPosition(LayoutRoot).X)
            valore = CInt(mousePosition * percentualeDifferenza - difference + 10)
            ' TimeSpan counts in 100-nanosecond ticks, so 3000000 ticks is 0.3 seconds.
            ScrollPath(valore, 3000000)
        End If
    End Sub

    Private Sub ScrollPath(ByVal value As Integer, ByVal interval As Long)
        Dim da As New ThicknessAnimation

        ' To sets all four sides, so once this runs the 3-pixel margin from RefreshVisualPath is
        ' replaced by zero on the other sides.
        da.To = New Thickness(0, 0, value, 0)
        da.Duration = New Duration(New TimeSpan(interval))

        StackPanelPathList.BeginAnimation(FrameworkElement.MarginProperty, da)
    End Sub
#End Region
End Class
