' Implements a five-step rating control that keeps its value on a 0 to 99 scale and shows it by
' checking R1 through R5 cumulatively. A click on R0 to R5 stores a fixed value, marks the value
' as user changed and raises RatingValueChanged. A mouse-enter handler only previews a level, and
' the MouseLeave handler undoes the preview by calling SetUI. Setting RatingValue or
' RatingValue1_5 from code also records a baseline that UndoUserChanged restores. Every click and
' mouse-enter handler is gated by _NotReadOnly, which stays False until IsReadOnly is set to
' False, so a new control ignores clicks and hover.
Imports System.Windows.Media.Animation
Imports System.Windows.Markup
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives

Namespace DrasaRix
Public Partial Class ControlRating
    Inherits UserControl

    ''' <summary>
    ''' Stored on the 0 to 99 scale, but RatingValue accepts any UShort up to 65535, and anything
    ''' from 99 up displays as five.
    ''' </summary>
    Private _RatingValue As UShort                              '    Rating value
    ''' <summary>
    ''' Baseline restored by UndoUserChanged; only the two property setters update it, clicks do
    ''' not, and before either setter runs it keeps the field default of 0.
    ''' </summary>
    Private _RatingValueBeforeUserChanged As UShort             '    Rating value before user changed
    ''' <summary>
    ''' Holds the inverse of IsReadOnly; every click and mouse-enter handler checks it before
    ''' touching state.
    ''' </summary>
    Private _NotReadOnly As Boolean                             '    Control is read only - defaults to read only
    ''' <summary>
    ''' Set True only by the click handlers, and cleared by the constructor, both setters and
    ''' UndoUserChanged.
    ''' </summary>
    Private _ValueChangedByUser As Boolean                      '    VValue has been changed by user

    ''' <summary>
    ''' Parameterless, so subscribers get no sender or value and must read RatingValue or
    ''' ValueChangedByUser themselves; inside this class the name hides System.EventHandler.
    ''' </summary>
    Public Delegate Sub EventHandler()

    ''' <summary>
    ''' Raised only by the click handlers, after the value and display are updated, and never by the
    ''' property setters or UndoUserChanged.
    ''' </summary>
    Friend Event RatingValueChanged As EventHandler

    '****************************************************************
    '                       Translate
    '****************************************************************
    Private Function Rating5to99(ByVal Value As UShort) As UShort

        ' Maps a star count to the same fixed values the click handlers store, e.g. 3 gives 50;
        ' any count above 5 is treated as 5 and gives 99.
        Select Case Value
            Case 0
                Return 0
            Case 1
                Return 1
            Case 2
                Return 25
            Case 3
                Return 50
            Case 4
                Return 75
            Case Else
                Return 99
        End Select

    End Function

    '****************************************************************
    '                       Translate
    '****************************************************************
    Private Function Rating99to5(ByVal Value As UShort) As UShort

        ' Buckets a 0 to 99 value into star counts with bands a quarter wide, e.g. 60 falls in 50
        ' To 74 and gives 3. A value of 1 already gives one star, so only 0 shows none, and 99 or
        ' more gives five.
        Select Case Value
            Case 0
                Return 0
            Case 1 To 24
                Return 1
            Case 25 To 49
                Return 2
            Case 50 To 74
                Return 3
            Case 75 To 98
                Return 4
            Case Else
                Return 5
        End Select

    End Function

    '****************************************************************
    '                       SetUI
    '****************************************************************
    Private Sub SetUI()

        '    Activate radio buttons to show the rating value

        Select Case Rating99to5(_RatingValue)
            ' Checks are cumulative: for n stars R1 through Rn are checked and the rest cleared,
            ' so the display reflects only the bucket and not the exact stored value.
            Case 0
                R1.IsChecked = False
                R2.IsChecked = False
                R3.IsChecked = False
                R4.IsChecked = False
                R5.IsChecked = False
            Case 1
                R1.IsChecked = True
                R2.IsChecked = False
                R3.IsChecked = False
                R4.IsChecked = False
                R5.IsChecked = False
            Case 2
                R1.IsChecked = True
                R2.IsChecked = True
                R3.IsChecked = False
                R4.IsChecked = False
                R5.IsChecked = False
            Case 3
                R1.IsChecked = True
                R2.IsChecked = True
                R3.IsChecked = True
                R4.IsChecked = False
                R5.IsChecked = False
            Case 4
                R1.IsChecked = True
                R2.IsChecked = True
                R3.IsChecked = True
                R4.IsChecked = True
                R5.IsChecked = False
            Case 5
                R1.IsChecked = True
                R2.IsChecked = True
                R3.IsChecked = True
                R4.IsChecked = True
                R5.IsChecked = True
            Case Else
                R1.IsChecked = True
                R2.IsChecked = True
                R3.IsChecked = True
                R4.IsChecked = True
                R5.IsChecked = True
        End Select

    End Sub

    Public Sub New()

        '    Create the UI

        InitializeComponent()

        '    Preset the rating

        _RatingValue = 0

        _ValueChangedByUser = False

        ' Syncs the display with the zero value; _NotReadOnly is left False here, so the control
        ' starts read-only.
        SetUI()

    End Sub

    ''' <summary>
    ''' Hover handlers preview the level under the mouse without changing _RatingValue; the
    ''' MouseLeave handler undoes the preview, or a click replaces it through SetUI. Entering R0
    ''' previews zero.
    ''' </summary>
    Private Sub R0_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles R0.MouseEnter

        '    Show low rating

        If _NotReadOnly = True Then

            R1.IsChecked = False
            R2.IsChecked = False
            R3.IsChecked = False
            R4.IsChecked = False
            R5.IsChecked = False

        End If

    End Sub

    Private Sub R1_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles R1.MouseEnter

        '    Show low rating

        If _NotReadOnly = True Then

            R1.IsChecked = True
            R2.IsChecked = False
            R3.IsChecked = False
            R4.IsChecked = False
            R5.IsChecked = False

        End If

    End Sub

    Private Sub R2_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles R2.MouseEnter

        '    Show low rating

        If _NotReadOnly = True Then

            R1.IsChecked = True
            R2.IsChecked = True
            R3.IsChecked = False
            R4.IsChecked = False
            R5.IsChecked = False

        End If

    End Sub

    Private Sub R3_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles R3.MouseEnter

        '    Show low rating

        If _NotReadOnly = True Then

            R1.IsChecked = True
            R2.IsChecked = True
            R3.IsChecked = True
            R4.IsChecked = False
            R5.IsChecked = False

        End If

    End Sub

    Private Sub R4_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles R4.MouseEnter

        '    Show low rating

        If _NotReadOnly = True Then

            R1.IsChecked = True
            R2.IsChecked = True
            R3.IsChecked = True
            R4.IsChecked = True
            R5.IsChecked = False

        End If

    End Sub

    ''' <summary>
    ''' Same preview pattern as the other hover handlers; in read-only mode nothing changes, so the
    ''' display stays at the stored value.
    ''' </summary>
    Private Sub R5_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles R5.MouseEnter

        '    Show low rating

        If _NotReadOnly = True Then

            R1.IsChecked = True
            R2.IsChecked = True
            R3.IsChecked = True
            R4.IsChecked = True
            R5.IsChecked = True

        End If

    End Sub

    '****************************************************************
    '                       RatingValue
    '****************************************************************
    Friend Property RatingValue() As UShort
        Get
            ' Returns the exact stored value, so a 60 set by code comes back as 60 even though the
            ' display shows three.
            Return _RatingValue
        End Get
        Set(ByVal value As UShort)
            ' Set new rating value
            _RatingValue = value
            ' A value set by code counts as not user changed and becomes the new undo baseline.
            _ValueChangedByUser = False
            SetUI()
            _RatingValueBeforeUserChanged = _RatingValue
        End Set
    End Property

    '****************************************************************
    '                       RatingValue1_5
    '****************************************************************
    Friend Property RatingValue1_5() As UShort
        Get
            ' Derived on each read, e.g. a stored 60 reads as 3.
            Return Rating99to5(_RatingValue)
        End Get
        Set(ByVal value As UShort)
            ' Set new rating value from a 1 5 value
            _RatingValue = Rating5to99(value)
            ' Round trip: setting 3 stores 50 and reads back 3, while setting 7 stores 99 and
            ' reads back 5.
            _ValueChangedByUser = False
            SetUI()
            _RatingValueBeforeUserChanged = _RatingValue
        End Set
    End Property


    '****************************************************************
    '                       IsReadOnly
    '****************************************************************
    Friend Property IsReadOnly() As Boolean
        '    Return current readonly status
        Get
            Return Not _NotReadOnly
        End Get
        '    Set readonly status
        Set(ByVal value As Boolean)

            _NotReadOnly = Not value

            ' The rectangle is collapsed when the control is editable and visible when it is
            ' read-only; separately, every handler also checks _NotReadOnly.
            If _NotReadOnly = True Then

                ReadOnlyRectangle.Visibility = Windows.Visibility.Collapsed

            Else

                ReadOnlyRectangle.Visibility = Windows.Visibility.Visible

            End If
        End Set
    End Property

    '****************************************************************
    '                       UndoUserChanged
    '****************************************************************
    Friend Sub UndoUserChanged()

        ' Reverts to the value last set by code and discards any clicks since then; no
        ' RatingValueChanged is raised, so listeners must re-read the value themselves.
        _RatingValue = _RatingValueBeforeUserChanged
        _ValueChangedByUser = False
        SetUI()

    End Sub

    '****************************************************************
    '                       UserChangedValue
    '****************************************************************
    Friend ReadOnly Property ValueChangedByUser() As Boolean
        '    True indicates the user changed the rating value
        Get
            Return _ValueChangedByUser
        End Get
    End Property

    '****************************************************************
    '                       R5_Click
    '****************************************************************
    Private Sub R5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R5.Click

        '    Set rating value

        If _NotReadOnly = True Then

            ' Each click handler stores the value Rating5to99 gives for its star count, here 99
            ' for five, so clicks and RatingValue1_5 agree.
            _RatingValue = 99
            _ValueChangedByUser = True
            SetUI()

            ' The event fires after SetUI, so a handler reading RatingValue sees the new value; it
            ' also fires when the clicked level equals the current one.
            RaiseEvent RatingValueChanged()

        End If

    End Sub

    '****************************************************************
    '                       R4_Click
    '****************************************************************
    Private Sub R4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R4.Click

        '    Set rating value

        If _NotReadOnly = True Then

            _RatingValue = 75
            _ValueChangedByUser = True
            SetUI()

            RaiseEvent RatingValueChanged()

        End If

    End Sub

    '****************************************************************
    '                       R3_Click
    '****************************************************************
    Private Sub R3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R3.Click

        '    Set rating value

        If _NotReadOnly = True Then

            _RatingValue = 50
            _ValueChangedByUser = True
            SetUI()

            RaiseEvent RatingValueChanged()

        End If

    End Sub

    '****************************************************************
    '                       R2_Click
    '****************************************************************
    Private Sub R2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R2.Click

        '    Set rating value

        If _NotReadOnly = True Then

            _RatingValue = 25
            _ValueChangedByUser = True
            SetUI()

            RaiseEvent RatingValueChanged()

        End If

    End Sub

    '****************************************************************
    '                       R1_Click
    '****************************************************************
    Private Sub R1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R1.Click

        '    Set rating value

        If _NotReadOnly = True Then

            ' One star stores 1, the bottom of the 1 To 24 band, rather than 25.
            _RatingValue = 1
            _ValueChangedByUser = True
            SetUI()

            RaiseEvent RatingValueChanged()

        End If

    End Sub

    '****************************************************************
    '                       R0_Click
    '****************************************************************
    Private Sub R0_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles R0.Click

        '    Set rating value

        If _NotReadOnly = True Then

            ' Storing 0 makes SetUI clear every check, yet ValueChangedByUser is still set and the
            ' event still fires.
            _RatingValue = 0
            _ValueChangedByUser = True
            SetUI()

            RaiseEvent RatingValueChanged()

        End If

    End Sub

    '****************************************************************
    '                       Handles MouseLeave
    '****************************************************************
    Private Sub ControlRating_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles MyBase.MouseLeave

        ' Restores the display from _RatingValue and discards any hover preview; this runs on
        ' every mouse leave, whether or not the control is read-only.
        SetUI()

    End Sub


End Class
End Namespace
