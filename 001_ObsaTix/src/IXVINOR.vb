''' <summary>
''' The window calls that frmMessageBulle makes (layered style, alpha, rounded region), done with
''' what WinForms offers: the form's Opacity and Region.
''' </summary>
Namespace IXVINOR

    Public NotInheritable Class User32Wrappers
        Private Shared ReadOnly ExStyles As New Dictionary(Of IntPtr, Integer)

        Public Enum GWL As Integer
            ExStyle = -20
        End Enum

        Public Enum WS_EX As Integer
            TRANSPARENT = &H20
            LAYERED = &H80000
        End Enum

        Public Enum LWA As Integer
            Alpha = &H2
        End Enum

        Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL) As Integer
            Dim style As Integer = 0
            ExStyles.TryGetValue(hWnd, style)
            Return style
        End Function

        ''' <summary>Keeps the window's extended style; returns the former one.</summary>
        Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL, ByVal dwNewLong As Integer) As Integer
            Dim old As Integer = GetWindowLong(hWnd, nIndex)
            ExStyles(hWnd) = dwNewLong
            Return old
        End Function

        ''' <summary>Sets the alpha (0 to 255) of a window made layered as the form's Opacity.</summary>
        Public Shared Function SetLayeredWindowAttributes(ByVal hWnd As IntPtr, ByVal crKey As Integer, ByVal bAlpha As Integer, ByVal dwFlags As LWA) As Boolean
            Dim f As Form = TryCast(Control.FromHandle(hWnd), Form)
            If f Is Nothing OrElse (GetWindowLong(hWnd, GWL.ExStyle) And WS_EX.LAYERED) = 0 Then Return False
            If (dwFlags And LWA.Alpha) <> 0 Then f.Opacity = bAlpha / 255
            Return True
        End Function

        ''' <summary>Gives the window (a copy of) the region made by GDI32Wrappers.</summary>
        Public Shared Function SetWindowRgn(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal bRedraw As Boolean) As Integer
            Dim c As Control = Control.FromHandle(hWnd)
            Dim r As Region = Nothing
            If c Is Nothing OrElse Not GDI32Wrappers.Regions.TryGetValue(hRgn, r) Then Return 0
            c.Region = r.Clone
            If bRedraw Then c.Invalidate()
            Return 1
        End Function
    End Class

    Public NotInheritable Class GDI32Wrappers
        Friend Shared ReadOnly Regions As New Dictionary(Of IntPtr, Region)
        Private Shared LastHandle As Integer = 0

        ''' <summary>A rectangle from (x1, y1) to (x2, y2) with corners rounded by ellipses of
        ''' w x h; the handle stays valid until DeleteObject.</summary>
        Public Shared Function CreateRoundRectRgn(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal w As Integer, ByVal h As Integer) As IntPtr
            Dim p As New Drawing2D.GraphicsPath
            p.AddArc(x1, y1, w, h, 180, 90)
            p.AddArc(x2 - w, y1, w, h, 270, 90)
            p.AddArc(x2 - w, y2 - h, w, h, 0, 90)
            p.AddArc(x1, y2 - h, w, h, 90, 90)
            p.CloseFigure()
            LastHandle += 1
            Regions(New IntPtr(LastHandle)) = New Region(p)
            Return New IntPtr(LastHandle)
        End Function

        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
            Dim r As Region = Nothing
            If Not Regions.TryGetValue(hObject, r) Then Return False
            Regions.Remove(hObject)
            r.Dispose()
            Return True
        End Function
    End Class

End Namespace
