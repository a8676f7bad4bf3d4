''' <summary>
''' Holds the app's shared captions and the trial flag, and lays out the main form's header and
''' footer panel. INIT_OBRILIN first positions the controls, then uses IS_TRIAL_VERSION to show or
''' hide the order button and to add a demo tag to the window caption. The order handler checks the
''' same flag to choose which web page to open.
''' </summary>
Module basOBRILIN

    Public APP_NAME As String = "Export Directory Structure to Excel"
    Public APP_TAG As String = "export-directory-structure-to-excel"
    Public APP_SHORT_DESC As String = "Export a directory structure to Excel CSV format."

    Dim imgBorder As Bitmap

    Public IS_TRIAL_VERSION As Boolean = True


    Public Sub INIT_OBRILIN()

        ' Any failing step in the layout or control access is skipped silently, and the rest still
        ' runs.
        On Error Resume Next

        Setup_Panel1()

        If IS_TRIAL_VERSION = True Then
            Main.ORDERBUTTON.Visible = True
            Main.Text = APP_NAME & " [Demo]"
        Else
            Main.ORDERBUTTON.Visible = False
            Main.Text = APP_NAME
        End If

    End Sub

    Public Sub Setup_Panel1()

        Dim iMargin As Integer = 10

        Main.Panel1.Width = Main.ClientRectangle.Width - (iMargin * 2)
        Main.Panel1.Left = iMargin
        ' This pins the panel to the bottom: a client height of 400 and a panel height of 40 give
        ' Top = 400 - 40 - 10 = 350.
        Main.Panel1.Top = Main.ClientRectangle.Height - Main.Panel1.ClientRectangle.Height - iMargin

        Main.lblCopyright.Text = "Copyright © Northwind Labs"
        Main.lblCopyright.Left = iMargin
        Main.lblURL.Left = Main.Panel1.ClientRectangle.Width - Main.lblURL.ClientRectangle.Width - iMargin
        ' Centers the label vertically in the panel; "/" yields a Double, which is rounded when
        ' stored in Top.
        Main.lblCopyright.Top = ((Main.Panel1.ClientRectangle.Height) / 2) - ((Main.lblCopyright.ClientRectangle.Height) / 2)
        Main.lblURL.Top = ((Main.Panel1.ClientRectangle.Height) / 2) - ((Main.lblURL.ClientRectangle.Height) / 2)

        Main.lblTITLE.Top = 7
        Main.lblShortDesc.Top = Main.lblTITLE.Bottom - 2

        Main.lblTITLE.Text = APP_NAME
        Main.lblShortDesc.Text = APP_SHORT_DESC

        Main.ICO.Left = iMargin
        Main.ICO.Top = 3
        Main.lblTITLE.Left = Main.ICO.Right + 7
        Main.lblShortDesc.Left = Main.lblTITLE.Left + 1
        Main.ORDERBUTTON.Top = ((Main.lblLine.ClientRectangle.Height) / 2) - ((Main.ORDERBUTTON.ClientRectangle.Height) / 2)
        ' The right-hand gap equals the button's Top, so its distance from the right edge matches
        ' its offset from the top.
        Main.ORDERBUTTON.Left = Main.ClientRectangle.Width - Main.ORDERBUTTON.ClientRectangle.Width - Main.ORDERBUTTON.Top

    End Sub

    Public Sub ORDER_NOW(sender As Object, e As EventArgs)

        OPEN_ORDERING_URL()

    End Sub

    Public Sub OPEN_ORDERING_URL()

        ' A failure inside OpenURL is ignored, so clicking the button never raises an error.
        On Error Resume Next

        If IS_TRIAL_VERSION = True Then
            Call OpenURL("http://www.northwindlabs.example/order/" & APP_TAG)
        Else
            Call OpenURL("http://www.northwindlabs.example/products/" & APP_TAG)
        End If

    End Sub

End Module
