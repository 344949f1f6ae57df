''' <summary>
''' Scales design sizes by the system DPI factor and finishes a form's layout with them, adding
''' right-to-left settings and the system message font.
''' </summary>
Friend MustInherit Class ScaledForm : Inherits StatefulForm

    Friend Shared Function ScaleSize(ByVal x As Integer, ByVal y As Integer) As Size
        If SystemMonitor.DpiScale <> 1.0F Then
            ' Adding 0.25 before CInt rounds the product: at scale 1.5, x = 7 gives 10.75 and so
            ' 11.
            Return New Size(CInt(x * SystemMonitor.DpiScale + 0.25F), CInt(y * SystemMonitor.DpiScale + 0.25F))
        End If
        Return New Size(x, y)
    End Function

    Protected Shared Function ScalePoint(ByVal x As Integer, ByVal y As Integer) As Point
        If SystemMonitor.DpiScale <> 1.0F Then
            Return New Point(CInt(x * SystemMonitor.DpiScale + 0.25F), CInt(y * SystemMonitor.DpiScale + 0.25F))
        End If
        Return New Point(x, y)
    End Function

    Friend Sub FinalizeLayout(ByVal w As Integer, ByVal h As Integer)
        ClientSize = ScaleSize(w, h)
        If Localizer.RTL Then
            Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
            RightToLeftLayout = True
        End If
        ' Automatic scaling is off, so sizes set through ScaleSize are not scaled a second time.
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Font = SystemMonitor.BaseMessageFont
        Me.ResumeLayout(True)
    End Sub

End Class
