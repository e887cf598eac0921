Public Class KioskPopUp

    ''' <summary>
    ''' Windows reads CreateParams only when the window handle is created, so these styles apply
    ''' once per handle.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get

            Dim baseParams As CreateParams = MyBase.CreateParams

            baseParams.Style = baseParams.Style And &HFF3FFFFF   'remove WS_CAPTION from CreateParams class
            baseParams.Style = baseParams.Style And Not &H800000 'remove WS_BORDER
            baseParams.Style = baseParams.Style And &HFFFBFFFF 'hide diolog THICKFRAME
            Return baseParams
        End Get
    End Property

End Class
