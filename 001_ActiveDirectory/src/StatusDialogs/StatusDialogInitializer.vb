' Lays out a StatusUpdaterForm from a StatusUpdaterInfo before the form is shown. It sets the
' default label texts, removes the cancel button when it is not needed, and arranges the controls
' for the chosen dialog type. The text-only variant uses ConfigureLayout.
#Region "Imports"
Imports System.Windows.Forms
Imports ARKADCollectionCOM.Support
Imports ActiveDirectory
#End Region
Namespace StatusDialogs
    Friend Class StatusDialogInitializer
        Private objStatusUpdaterInfo As StatusUpdaterInfo
        Sub New(ByVal StatusUpdaterInfo As StatusUpdaterInfo)
            objStatusUpdaterInfo = StatusUpdaterInfo
        End Sub
        Public Sub InitializeStatusUpdater(ByRef frmUpdater As StatusUpdaterForm)
            With frmUpdater
                .StartPosition = FormStartPosition.CenterParent
                .FormBorderStyle = FormBorderStyle.FixedDialog
                ' Null or empty defaults fall back to fixed texts. IIf evaluates both branches and
                ' returns an Object, which is assigned to the label text.
                ._lblDescription.Text = IIf(String.IsNullOrEmpty(objStatusUpdaterInfo.DefaultOverAllDescription), "Initializing ...", objStatusUpdaterInfo.DefaultOverAllDescription)
                ._lblCurrentProgress.Text = IIf(String.IsNullOrEmpty(objStatusUpdaterInfo.DefaultCurrentDescription), "Please wait ...", objStatusUpdaterInfo.DefaultCurrentDescription)
                If (objStatusUpdaterInfo.IsCancelButtonNeeded = False) Then
                    ' Without a cancel button the form shrinks to 336 x 103. Disposing the button
                    ' also removes it from the form.
                    .Size = New Size(336, 103)
                    .cmdCancel.Dispose()
                End If

                Select Case objStatusUpdaterInfo.StatusUpdaterType
                    ' Both types get the same marquee layout, so ShowProgressBarWithPercentage
                    ' shows no percentage here.
                    Case Common.StatusUpdaterTypeEnum.ShowMarqueeOnly, Common.StatusUpdaterTypeEnum.ShowProgressBarWithPercentage

                        With ._lblCurrentProgress
                            .Location = New Point(8, 42)
                            .Size = New Size(315, 20)
                        End With
                        ._lblDescription.Size = New Size(315, 26)
                        ._pgBar.Location = New Point(6, 68)
                        ._pgBar.Size = New Point(317, 23)
                        ._pgBar.Style = ProgressBarStyle.Marquee

                    Case Common.StatusUpdaterTypeEnum.ShowNormalWithPercantage
                        ' The progress bar is disposed, and ConfigureLayout grows the form to 336
                        ' x 155, leaving room for a taller description label and the cancel
                        ' button.
                        ._pgBar.Dispose()
                        .Text = "Collecting data..."
                        ConfigureLayout(frmUpdater, ._lblDescription, ._lblCurrentProgress, .cmdCancel)
                End Select
            End With
        End Sub
        ''' <summary>
        ''' Only positions and sizes change; none of the ByRef parameters is reassigned.
        ''' </summary>
        Friend Sub ConfigureLayout(ByRef frmUpdater As StatusUpdaterForm, ByRef lblOverAllStatus As Label, ByRef lblCurrentActionStatus As Label, ByRef cmdCancel As Button)
            frmUpdater.Size = New Point(336, 155)
            lblOverAllStatus.Location = New Point(8, 4)
            lblCurrentActionStatus.Location = New Point(8, 59)
            lblOverAllStatus.Size = New Size(315, 30)
            cmdCancel.Location = New Point(109, 88)
        End Sub
    End Class
End Namespace
