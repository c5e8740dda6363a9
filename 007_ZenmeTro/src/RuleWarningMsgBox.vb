Public Class RuleWarningMsgBox
    ''' <summary>
    ''' Holds "Yes", "Add", "No" or "Ok" after a button closes the form, and stays empty otherwise.
    ''' </summary>
    Public Property UserSelection As String
    Private warningType As String
    Private detail As Boolean
    Private API_message As String
    Private API_detailMessage As String
    ''' <summary>
    ''' Read once from the primary screen when the form is created, and every size below derives
    ''' from these values.
    ''' </summary>
    Private screenHeight As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height
    Private screenWidth As Integer = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
    ''' <summary>
    ''' Field initializers run in declaration order, so screenWidth is already set here. The
    ''' division yields a Double that is rounded into the Integer: 1920 gives 20, and 1366 gives 14.
    ''' </summary>
    Private marginWidth As Integer = screenWidth / 96
    Private popupWidth As Integer = 0

    Public Property Justification() As String
        Get
            Return Me.tbxJustification.Text
        End Get
        Set(ByVal value As String)
            Me.tbxJustification.Text = value
        End Set
    End Property

    Public Property RequestOverridden() As Boolean
        Get
            Return Me.cbOverride.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.cbOverride.Checked = value
        End Set
    End Property

    Public Sub New(ByVal message As String, ByVal detailMessage As String, ByVal type As String, ByVal title As String, ByVal addEnabled As Boolean, ByVal showJustification As Boolean, ByVal showOverride As Boolean)

        Me.InitializeComponent()
        ' Needed to avoid the "&" being interpreted as the windows form hotkey/accessor char. Using '&&' will draw a single '&'. See MSDN "Label Control (Windows Forms)".
        API_message = message.Replace("&", "&&")
        ' Both strings must be non-null, because Replace is called on them directly. An empty
        ' input stays empty after escaping, which the check below relies on.
        API_detailMessage = detailMessage.Replace("&", "&&")

        ' Do not show the button to show more information if no data is provided
        If API_detailMessage = String.Empty Then
            Me.moreDetailslabel.Visible = False
            Me.moreDetailslabel.Enabled = False
            Me.moreDetailslabel.Text = String.Empty
        End If

        If Not showJustification Then
            Me.lblJustification.Visible = False
            Me.tbxJustification.Visible = False
        End If

        If Not showOverride Then
            Me.cbOverride.Visible = False
        End If

        Me.detail = False
        Me.Text = title
        warningType = type

        ' try to disable add button
        If addEnabled = False Then
            Me.addBtn.Visible = False
        End If

        ' try to enable add button
        If addEnabled = True Then
            Me.addBtn.Visible = True
        End If

        'if type of warning is definitely a block, then change the options to an OK button.
        If warningType = "Block" Then
            Me.addBtn.Visible = False
            Me.yesBtn.Visible = False
            Me.noBtn.Text = "OK"
                'if type of warning is a suspected spoof, change the 3 'add whitelist' buttons to 1 button
        ElseIf warningType = "spoof" Then
            Me.addBtn.Text = "&Add to whitelist"
            Me.addBtn.Location = New System.Drawing.Point(9, 227)
            Me.yesBtn.Visible = False
            Me.noBtn.Text = "Ignore"
        ElseIf warningType = "guardian" Then
            ' Appended after the ampersand escaping and only to the main message. Toggling back to
            ' API_message keeps this line, and the detail text never shows it.
            API_message += vbNewLine & vbNewLine & "Please select what you would have clicked on..."
        ElseIf warningType = "rule_builder" Then
            Me.addBtn.Visible = False
            Me.yesBtn.Visible = False
            Me.noBtn.Text = "OK"
        ElseIf warningType = "Recheck" Then
            Me.addBtn.Visible = True
            Me.addBtn.Text = "&Send"
            Me.noBtn.Text = "&Return"
            Me.yesBtn.Text = "&Check"
        ElseIf warningType = "Recheck_offline" Then
            Me.addBtn.Visible = True
            Me.addBtn.Text = "&Send"
            Me.noBtn.Text = "&Return"
            Me.yesBtn.Text = "&Check"
        End If

        Me.messageBox2.Text = API_message
        Me.UserSelection = String.Empty

        Me.messageBox2.BackColor = Color.Transparent

        ' Runs before Load turns on messageBox2.AutoSize, so this pass still sees the designer
        ' label height of 20 and takes the short-message branch. Load runs autoResize again once
        ' the label can grow to fit its text.
        autoResize()

    End Sub

    Private Sub addBtn_Click(sender As Object, e As EventArgs) Handles addBtn.Click
        If JustificationValidation() Then
            Me.UserSelection = "Add"
            Me.Close()
        End If
    End Sub

    Private Sub yesBtn_Click(sender As Object, e As EventArgs) Handles yesBtn.Click
        If JustificationValidation() Then
            Me.UserSelection = "Yes"
            Me.Close()
        End If
    End Sub

    Private Sub noBtn_Click(sender As Object, e As EventArgs) Handles noBtn.Click
        ' Only Block and spoof report "Ok". Every other type reports "No", including rule_builder,
        ' whose button also reads OK. This button skips the justification check.
        If warningType = "Block" Or warningType = "spoof" Then
            Me.UserSelection = "Ok"
            Me.Close()
        Else
            Me.UserSelection = "No"
            Me.Close()
        End If
    End Sub

    Private Sub moreDetailslabel_Click(sender As Object, e As EventArgs) Handles moreDetailslabel.Click
        If Me.detail = False Then
            messageBox2.Text = Me.API_detailMessage
            moreDetailslabel.Text = "Return"
            Me.detail = True
            ' Switching the text changes the label height, so the container and the window are
            ' measured again.
            autoResize()
        Else
            messageBox2.Text = Me.API_message
            moreDetailslabel.Text = "Why has Zenbetra flagged this email?"
            Me.detail = False
            autoResize()
        End If
    End Sub

    Private Sub RuleWarningMsgBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Width = 600
        Me.Height = 282
        Me.messageBox2.AutoSize = True

        ' This is the second sizing pass. With AutoSize now on, messageBox2.Height reflects the
        ' wrapped text and selects the real height branch. The Width and Height set just above are
        ' replaced by the sizes autoResize assigns.
        autoResize()

    End Sub

    Private Function JustificationValidation()
        ' The trimmed text is written back, so Justification returns it afterwards and
        ' whitespace-only input counts as empty.
        Me.tbxJustification.Text = Trim(Me.tbxJustification.Text)
        ' Validation applies only while the justification row is shown. Visible is read at click
        ' time, when the form is on screen.
        If Me.lblJustification.Visible And Me.tbxJustification.Visible And Me.tbxJustification.Text = String.Empty Then
            Module1.ZenbetraMessageBox("Missing Justification", MsgBoxStyle.OkOnly, "Zenbetra")
            Return False
        End If
        Return True
    End Function

    ' autoResize
    ' This function will automatically resize all dimensions of the warning popup, including:
    '      'Container' -- holds the warning message and is automatically scrollable
    '      'Warning' [Popup] -- the form itself, represents the general size of the window
    '      Linespacing for the warning message
    '      Text box containing the warning message

    ' ========================================================================================================================================
    ' == Priorities
    ' ========================================================================================================================================
    ' * The 3 main features that this developer thought were important were:
    '   -- (1) Text size and linespacing should be pre-set, and not be affected by increased/decreased screen resolutions
    '   -- (2) No matter the size of the screen, the popup itself should be proportionally sized
    '   -- (3) The content inside of the containerBox (either the message or more detailed message) should be placed
    '      within the window and as close to the center of the window as possible, regardless of the size of the container
    '      and with no unnecessary space above, below, or to the left or right of the text.
    ' ========================================================================================================================================
    ' == INSTRUCTIONS
    ' ========================================================================================================================================
    ' * In order to created center-aligned and pre-sized text without creating two separate labels and blocks for both the message and the
    '   more detailed message (which would make this problem easier, but not as aesthetically pleasing), we created a single blocks of text
    '   (which always begins at the same location) and is contained in a separate box (the container) within the larger greyBox.
    ' * First, all of the dimensions of the containerBox and text within are preset. The movement of the container is based on whether or
    '   not one needs to be scroll bars, which is caused by too much information to be displayed using the preset dimensions.
    '    -- Due to the visual nature of using a small text (Arial 9) in small boxes (i.e. 400x120, so finding where the scroll bar appears can
    '       be easy by just comparing the size of the containerBox to the size of the messageBox2.
    '    -- However, to further break it down to a smaller level, we tracked when the scroll bar first appears by adding a new character to
    '       a string until the scroll appears in the containerBox. All characters added were the same, but were smaller (like a period) than
    '       the average character of the relevant document. We space this way to avoid artificially centering the text when the text is partially
    '       cutoff or a character decreases the width of a line.
    ' * Thus, creating bounds based on the preset dimensions and and when scroll bars appear in the container, 6 sets of dimensions are
    '   created as well as 6 different ways to position the window based on the height and width of the window.
    '   -- The general outline for the placement of the container and text inside of it is finding the MINIMUM of (1) the preset dimension or
    '      (2) the exact amount needed for the text when centered. This ensures the text thus remains within the popup and that the container
    '      does not grown unnecessarily bigger when there is more information displayed.
    '       > Each dimension can be derived from the 6 set of dimensions and adjusted based on the length of the text to form a differently
    '         shape container with it (i.e. we get large, narrow rectangles with small messages, and for larger messages we to create a more
    '         horizontal rectangle with a not-as-large width and greatly increased height (in our 5 year history with the popup, no message
    '         goes beyond near the bottom of the greyBox)
    '       > Still, if 7 lines are needed when the container is the the largest dimensions, we keep the text at the largest dimensions and
    '         only rely on the scroll bars to display the rest of the text.
    ' ========================================================================================================================================
    Public Sub autoResize()

        Dim containerHeight As Integer = 0
        Dim containerWidth As Integer = 0
        Dim greyHeight As Integer = 0
        ' Reserved in the message width so wrapped text does not run under the container's
        ' vertical scroll bar.
        Dim scroll_bar_width As Integer = SystemInformation.VerticalScrollBarWidth

        ' ======================================== HORIZONTAL MEASURES ========================================

        ' greyHeight should not change with any aspect ratio considerations, and should always be within the 1/36-1/12 range
        ' The height of the greyBox is calculated as the minimum of the screenHeight * (the longest possible time span between words)
        greyHeight = Me.noBtn.Height + (Me.screenHeight / 192) * 3   ' greyHeight between 1/36 and 1/12 in all resolutions

        ' Always have the popup begin at 0,0 and focused to not overlap with other windows and to show the windows "greyBox"
        Me.ContainerBox.Location = New Point(0, 0)       ' well, this shouldn't change at all

        ' ContainerBox position must be set to root and then focused using .Focus()
        Me.ContainerBox.VerticalScroll.Value = 0
        ' The scroll offset is returned to the top just above because AutoScroll children are
        ' placed relative to the current scroll position. Without that, messageBox2 would be
        ' placed off its margin after the user had scrolled.
        Me.ContainerBox.Focus()

        ' Set the location of the messageBox2 which should not change with any aspect ratio considerations
        Me.messageBox2.Location = New Point(Me.marginWidth, Me.marginWidth)

        ' --------------------------------------------------- CALCULATING WIDTH ----------------------------------------------------------
        ' The width of the containerBox will only after the width of the messageBox2, which varies with any aspect ratio considerations.
        ' The width of the messageBox2 should always be the minimum of the screen_width/3*2 and maxiumSize stored for the messageBox2
        ' The maximumSize of the messageBox2, which is displaced at varies moments throughout the Autoresize() function, must account
        '          for whether the "more detailed label must be seen": contiainerWidth = max(messageBox2.Width, moreDetailslabel.Width)

        ' The popupWidth should be left to vary based on the size of the window (resolution) and can be changed according to aspect ratios.
        If moreDetailslabel.Visible = True Then
            ' The floor of screenWidth / 3 plus both margins is larger than the landscape cap
            ' below. On normal landscape screens the width therefore always ends at screenWidth /
            ' 3, unless the override checkbox widens it.
            containerWidth = Math.Max(Me.moreDetailslabel.Width + marginWidth * 2, Math.Max(messageBox2.Width + marginWidth * 2 + scroll_bar_width, screenWidth / 3 + marginWidth * 2))
        Else
            containerWidth = Math.Max(screenWidth / 3 + marginWidth * 2, messageBox2.Width + marginWidth * 2 + scroll_bar_width)
        End If

        Dim aspect_ratio As Double = Me.screenWidth / Me.screenHeight
        ' A ratio of exactly 1 falls to the landscape branch. Portrait sets the width outright and
        ' ignores the message and link widths, so 1080 wide gives 617. On a super-wide screen 3440
        ' wide, the cap is 983.
        If aspect_ratio < 1 Then
            ' Portrait mode screens
            containerWidth = 4 * Me.screenWidth / 7
        ElseIf aspect_ratio >= 2 Then
            ' Super wide screens
            If containerWidth > 2 * screenWidth / 7 Then
                containerWidth = 2 * screenWidth / 7
            End If
        ElseIf aspect_ratio >= 1 Then
            ' Normal landscape screens
            If containerWidth > screenWidth / 3 Then
                containerWidth = screenWidth / 3
            End If
        End If

        If Me.cbOverride.Visible Then
            ' The checkbox is auto-sized, so its text can push the container past the aspect-ratio
            ' cap. With the designer width of 609 and a margin of 20, the width becomes 649.
            containerWidth = System.Math.Max(containerWidth, Me.cbOverride.Width + Me.marginWidth * 2)
            Me.messageBox2.MaximumSize = New Size(System.Math.Max(Me.messageBox2.MaximumSize.Width, containerWidth - (Me.marginWidth * 2 + scroll_bar_width)), 0)
        End If

        ' The total width of the screen is determined by what the containerBox requires
        Me.popupWidth = containerWidth + Me.marginWidth * 2

        ' ======================================== VERTICAL MEASURES ========================================

        ' Here distances are due to the distance between allowed due to the preset value, or the message itself, limited by aspect ratio
        ' --------------------------------------------------- CALCULATING HEIGHT ----------------------------------------------------------
        '  Set the height of the containerBox based on the message size of the message
        '   -- If the messageBox2 is small, the ContainerBox is also small
        '       > However, set the messageBox2 to be at least 1/6 of the screen height before scroll needs to begin [get bigger]
        '   -- If the message is longer, make to container bigger and reduce the height until the screen is occupied by 1/3 of the height
        '       > When a scroll bar is to begin on this, the container is made as large as possible, using 1/3 of the screen height
        ' The height of the greyBox begans at the minimum of the 1/3 of the screenHeight or the maximumSize stored for the messageBox2
        ' Compare the position for the 1/8 and the 1/3 height of the screen, and expand it horizontally, and not vertically, unless needed

        ' Calculate where the containerBox must go based on the height of window
        If Me.messageBox2.Height < (screenHeight / 8) Then
            ' Short messages
            containerHeight = screenHeight / 6      ' containerHeight = 1/6 of screenHeight

            ' On a 1080-pixel screen this branch covers labels under 135 high and gives a fixed
            ' 180.
            Me.ContainerBox.Size = New Size(containerWidth, screenHeight / 6)
        ElseIf Me.messageBox2.Height < (screenHeight / 3) Then
            ' Medium length messages
            Me.ContainerBox.Size = New Size(containerWidth, screenHeight / 36 + Me.messageBox2.Height)
            ' On 1080 pixels this covers labels under 360 high and gives the label height plus 30.
            containerHeight = screenHeight / 36 + Me.messageBox2.Height         ' containerHeight = 1/36 of screen height + area of messageBox2
        Else
            ' Big Messages
            Me.ContainerBox.Size = New Size(containerWidth, screenHeight / 3)       ' containerHeight = 1/3 of screen height
            ' On 1080 pixels this is a fixed 360, and the rest of the text scrolls.
            containerHeight = screenHeight / 3
        End If

        'Determine the width of the containerBox
        Me.ContainerBox.Size = New Size(popupWidth, containerHeight)

        ' --------------------------------------------------- GREY BOX's DIMENSIONS ----------------------------------------------------------
        ' greyHeight should not change with any aspect ratio considerations (if at all), and should always be within the 1/36-1/12 range
        ' The height of the greyBox is calculated as the minimum of the screenHeight * (the longest possible time span between words)

        Dim totalScreenHeightWithoutWarnings As Integer
        ' Example on 1920x1080 with a short message, an 18-pixel link label and a greyHeight of
        ' 57: 180 + 18 + 9 + 57 + 54 = 318.
        totalScreenHeightWithoutWarnings = containerHeight + Me.moreDetailslabel.Height + (Me.moreDetailslabel.Height / 2) + greyHeight + screenHeight / 20
        If Me.cbOverride.Visible Then
            ' Each extra row reserves twice its own height. positionBtns subtracts the same
            ' amounts from vert_offset, so both places must change together or the rows run into
            ' the container.
            totalScreenHeightWithoutWarnings += Me.cbOverride.Height + Me.cbOverride.Height
        End If

        If Me.lblJustification.Visible And Me.tbxJustification.Visible Then
            tbxJustification.Width = containerWidth - marginWidth
            ' Reserves two label-plus-textbox heights, matching the four heights positionBtns
            ' subtracts when the justification row is shown.
            totalScreenHeightWithoutWarnings += tbxJustification.Height + lblJustification.Height + tbxJustification.Height + lblJustification.Height
        End If
        ' ======================================== PLACING AND SIZING OF CONTROLS WITHIN FORMS ========================================
        ' --------------------------------------------------- PLACING CONTAINER BOX ----------------------------------------------------------

        '  The containerBox represents the center region

        Me.messageBox2.Size = New Size(popupWidth, 0)
        ' A MaximumSize height of 0 leaves the height unbounded, so the auto-sized label wraps at
        ' this width and grows downward. The height used by the branches above was measured before
        ' this width was applied.
        Me.messageBox2.MaximumSize = New Size(containerWidth - 3 * Me.marginWidth, 0)

        ' Sets the width of the entire screen
        Dim windowWidth As Integer = (popupWidth + scroll_bar_width) + Me.marginWidth * 2
        ' Example: a popupWidth of 680, a 17-pixel scroll bar and two 20-pixel margins give 737.
        ' greyBox is docked to the bottom, so this resize moves the greyBox.Location.Y that
        ' positionBtns reads.
        Me.Size = New Size(windowWidth, totalScreenHeightWithoutWarnings)

        ' --------------------------------------------------- PLACING GREY BOX ----------------------------------------------------------
        ' The greyBox represents the footer on the bottom, and must be set to the same width of the container. This also set the height of
        '  each of the three buttons to either their standard or maximum size (taking the minimum of the two). Also it turns that button
        '  into a windows 'hot-key'.
        ' Moved up so greyBox.Size is not a 0 when we call positionBtns().
        ' Set the greyBox to the width of a window (windowWidth or the width of smaller components for the vertical monitors)
        Me.greyBox.Size = New Size(popupWidth, greyHeight)

        ' The min_width is a quarter of the greyBox.width, which is 1/(4*12) of the width of the screen
        ' The min_height is half of the greyBox.Height which is 1/(2) * 1/12 = 1/24 (8% from the center, as 1/24 * 6 + 1/2)
        Me.noBtn.MinimumSize = New Size(greyBox.Width / 4, greyBox.Height / 2)
        Me.yesBtn.MinimumSize = New Size(greyBox.Width / 4, greyBox.Height / 2)
        Me.addBtn.MinimumSize = New Size(greyBox.Width / 4, greyBox.Height / 2)

        ' Scaling Buttons

        ' Why?  the Scaling factor should always be based on the greyBox (to avoid issues with overlapping), and the MaximumSize of the greyBox is 3 times
        ' the minimum size of the greyBox to achieve proper size of bottom. Generally, the formate is 3/[C*x + 2], where C is the number of buttons,
        ' and X is the scaling factor
        ' which varies with the screenHeight based on the outer margins
        ' having alternating center to fotter spacing of 1/24 (and not a constant value) to avoid overlappig of messages and labels -- maybe not with this..
        ' at ~1 up and down
        Dim widthMaxAdd As Double = greyBox.Width - ((4 * (screenWidth / 192)))       ' C represents three set possible width factors on the screen
        ' Width-to-height ratios of the current button sizes, so each maximum height keeps that
        ' button's present proportions.
        Dim heightMaxAdd As Double = noBtn.Width / noBtn.Height
        Dim heightMaxYes As Double = addBtn.Width / addBtn.Height

        Dim noScaleWidthMax As Double = 3 * (widthMaxAdd / 10)          ' Using: (C-sizeRatio) / (15 * sizeRatio * 3), where sizeRatio = 1.5

        Dim yesScaleWidthMax As Double = 4 * (widthMaxAdd / 10)


        ' Example: a greyBox 700 wide on a 1920-pixel screen gives 700 - 40 = 660, so No and Yes
        ' cap at 198 wide and Add at 264. A 105x40 No button caps at 75 high.
        Me.noBtn.MaximumSize = New Size(noScaleWidthMax, noScaleWidthMax / heightMaxAdd)
        Me.yesBtn.MaximumSize = New Size(noScaleWidthMax, noScaleWidthMax / heightMaxAdd)
        Me.addBtn.MaximumSize = New Size(yesScaleWidthMax, yesScaleWidthMax / heightMaxYes)

        ' Sets the buttons to be at a Zorder 0 so that they appear in front of the greyBox, which is necessary since the buttons are technically placed
        '  upon the greyBox.
        Me.noBtn.BringToFront()
        Me.yesBtn.BringToFront()
        Me.addBtn.BringToFront()

        ' Position the Buttons
        positionBtns(containerHeight, totalScreenHeightWithoutWarnings, windowWidth)

        ' this is always good to have placed somewhere in the function
        Me.noBtn.Select()

        ' Brought to the front last, so it stays above the buttons and labels raised or moved
        ' before it.
        Me.ContainerBox.BringToFront()
        Me.ContainerBox.Focus()

    End Sub

    Private Sub positionBtns(ByVal containerHeight As Integer, ByVal totalHeight As Integer, ByVal windowWidth As Integer)

        ' Leaves 1.5 link-label heights above the grey box. If that lands above the container's
        ' bottom, the window grows by the difference and the link sits half its height below the
        ' container: a container of 180 and a link of 18 give 189.
        Dim vert_offset As Double = Me.greyBox.Location.Y - Me.moreDetailslabel.Height - Me.moreDetailslabel.Height / 2
        If vert_offset < containerHeight Then
            Dim extra_height As Double = containerHeight - vert_offset
            ' Shift warning down, and increase the size of the window
            vert_offset = vert_offset + extra_height + Me.moreDetailslabel.Height / 2   ' message position
            totalHeight += extra_height ' Add additional height the window
        End If

        Me.Size = New Size(windowWidth, totalHeight)

        If Me.lblJustification.Visible And Me.tbxJustification.Visible Then
            ' Read after Me.Size, so this uses the grey box position in the resized window. When
            ' the override is shown, the checkbox takes this slot and the justification rows move
            ' up two checkbox heights.
            Dim tbxYPosition As Integer = Me.greyBox.Location.Y - Me.moreDetailslabel.Height - Me.moreDetailslabel.Height / 2
            Dim lblYPosition As Integer = tbxYPosition - Me.tbxJustification.Height
            vert_offset = vert_offset - Me.lblJustification.Height - Me.tbxJustification.Height - Me.lblJustification.Height - Me.tbxJustification.Height

            If Me.cbOverride.Visible Then
                lblYPosition = lblYPosition - Me.cbOverride.Height - Me.cbOverride.Height
                tbxYPosition = tbxYPosition - Me.cbOverride.Height - Me.cbOverride.Height
            End If
            Me.lblJustification.Location = New Point(Me.messageBox2.Location.X, lblYPosition)
            Me.tbxJustification.Location = New Point(Me.messageBox2.Location.X, tbxYPosition)
        End If

        If Me.cbOverride.Visible Then
            vert_offset = vert_offset - Me.cbOverride.Height - Me.cbOverride.Height
            Me.cbOverride.Location = New Point(Me.messageBox2.Location.X, Me.greyBox.Location.Y - Me.moreDetailslabel.Height - Me.moreDetailslabel.Height / 2)
        End If

        ' DetailedLabel is now 1/2 window above greyBox, and there is NO overlap with 1/2 windows erversection
        Me.moreDetailslabel.Location = New Point(Me.messageBox2.Location.X, vert_offset)

        ' Create a minimum spacing allowance of 1/192, with the exact spacing varying from: 1/96 - 1/192 which is predetermined using the maximumSize
        '  control of the Buttons. Create one for each button
        Me.noBtn.Location = New Point(greyBox.Width - noBtn.Width - (screenWidth / 192), Math.Ceiling(greyBox.Location.Y + greyBox.Height / 2 - noBtn.Height / 2))
        ' Yes sits screenWidth / 192 from the left, and No sits the same distance from the right
        ' edge of the grey box (10 pixels at 1920 wide). Each button is centred vertically in the
        ' grey box.
        Me.yesBtn.Location = New Point(screenWidth / 192, Math.Ceiling(greyBox.Location.Y + greyBox.Height / 2 - yesBtn.Height / 2))

        ' Set the location of the middle button for the add button
        If Me.yesBtn.Visible = False Then
            ' With Yes hidden, Add takes Yes's left slot; otherwise it is centred on the grey box.
            Me.addBtn.Location = New Point(screenWidth / 192, Math.Ceiling(greyBox.Location.Y + greyBox.Height / 2 - addBtn.Height / 2))
        Else
            Me.addBtn.Location = New Point(greyBox.Location.X + greyBox.Width / 2 - addBtn.Width / 2, Math.Ceiling(greyBox.Location.Y + greyBox.Height / 2 - addBtn.Height / 2))
        End If
    End Sub

    Private Sub Panel1_MouseEnter(sender As Object, e As EventArgs) Handles ContainerBox.MouseEnter
        Me.ContainerBox.Focus()
    End Sub

    Private Sub messageBox2_MouseEnter(sender As Object, e As EventArgs) Handles messageBox2.MouseEnter
        Me.ContainerBox.Focus()
    End Sub

End Class
