Option Explicit On
Option Infer Off
Imports System.Drawing.Drawing2D

''' <summary>
''' Dots enter from the left and park one by one. Then they move on out of the right edge, and the
''' cycle repeats. A redraw happens every timer tick.
''' </summary>
Public Class DotProgressbar

    ' states
    Dim AreaHeight, AreaWidth As Integer
    Dim NumberOfItems, DistanceBetweenItems As Integer
    Dim ItemLength As Integer
    Dim ItemX() As Decimal
    Dim ItemIndex As Integer
    Dim Bmp As Bitmap
    Dim G1 As Graphics
    Dim Stage As Integer
    Dim dx1 As Integer
    Dim dx2 As Decimal
    ' shortcuts
    Private v_surrounding As Pen = New Pen(Color.Cyan)
    Private v_fill As Brush = New SolidBrush(Color.Cyan)

    ''' <summary>
    ''' Runs on load and on every resize, rebuilding the bitmap at the new size. Bitmap errors, such
    ''' as a zero size, are ignored and keep the old bitmap; otherwise the old one is released.
    ''' </summary>
    Private Sub DotProgressbar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load, Me.SizeChanged
        '
        Timer1.Stop()
        AreaHeight = PictureBox1.Height
        AreaWidth = PictureBox1.Width
        NumberOfItems = 5 ' items number default value
        DistanceBetweenItems = 5 ' items distance spacing default value
        ItemLength = 6 ' item lenght default value
        ItemIndex = 0
        Stage = 1
        dx1 = 20
        dx2 = 0.3D
        '
        ReDim ItemX(NumberOfItems - 1)
        '
        InitializePositions()
        '
        Try
            Dim OldBmp As Bitmap = Bmp
            Bmp = New Bitmap(AreaWidth, AreaHeight)
            If G1 IsNot Nothing Then G1.Dispose()
            G1 = Graphics.FromImage(Bmp)
            PictureBox1.Image = Bmp
            If OldBmp IsNot Nothing Then OldBmp.Dispose()
        Catch Ex As Exception
        End Try
        '
        Timer1.Start()
    End Sub


    Private Sub AnimateProgressBar()
        Dim A, B As Integer
        G1.Clear(BackColor)
        '
        If ItemIndex >= NumberOfItems Then
            ItemIndex = 0
            Stage += 1
            ' Stage 1 parks the dots near mid-width. Stage 2 sends them off the right edge, and
            ' after that all positions restart.
            If Stage = 3 Then
                Stage = 1
                InitializePositions()
            End If
        End If
        '
        B = CInt(AreaWidth / 2 * Stage - ItemLength * (ItemIndex + 1) - DistanceBetweenItems * (ItemIndex) + _
        NumberOfItems * (ItemLength + DistanceBetweenItems))
        '
        If ItemX(ItemIndex) + dx1 > B Then
            ' Only the current dot moves by dx1, and it snaps to target B instead of overshooting.
            ' With width 459 in stage 1, dot 0 stops at 278 and dot 4 at 234.
            ItemX(ItemIndex) = B
            ItemIndex += 1
        Else
            ItemX(ItemIndex) += dx1
        End If
        '
        For A = 0 To NumberOfItems - 1
            '
            G1.FillEllipse(v_fill, CSng(ItemX(A)), CInt((AreaHeight - ItemLength) / 2), ItemLength, ItemLength)
            ' Every dot also drifts by dx2 per tick, including parked ones.
            G1.DrawEllipse(v_surrounding, CSng(ItemX(A)), CInt((AreaHeight - ItemLength) / 2), ItemLength, ItemLength)
            '
            ItemX(A) += dx2

        Next
        '
        PictureBox1.Invalidate()
    End Sub

    ''' <summary>
    ''' Dots start off-screen left, ItemLength + DistanceBetweenItems apart: -6, -17, -28 and so on.
    ''' </summary>
    Private Sub InitializePositions()
        '
        Dim A As Integer
        '
        For A = 0 To NumberOfItems - 1
            '
            ItemX(A) = -ItemLength * (A + 1) - DistanceBetweenItems * A
        Next
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        AnimateProgressBar()
    End Sub

    ''' <summary>
    ''' Replaces the default cyan with the fore colour, releasing the pen and brush it replaces.
    ''' </summary>
    Private Sub DotProgressbar_ForeColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ForeColorChanged
        v_surrounding.Dispose()
        v_fill.Dispose()
        v_surrounding = New Pen(Me.ForeColor)
        v_fill = New SolidBrush(Me.ForeColor)
    End Sub
End Class
