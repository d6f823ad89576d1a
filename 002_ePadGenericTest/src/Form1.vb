' Lets the user pick a signature-pad provider, open one of its devices and draw the pen strokes
' into a picture box. Providers come from an ActiveX pad control or from an ePadVision object, and
' Form_Load lists both in one combo box. The open button walks through states held in g_fConnected
' and g_fOpened: the first click opens the provider and lists its devices, the next opens the
' chosen device, reads its coordinate range and sizes the picture box, and the one after closes
' everything. Both data handlers scale raw pad coordinates to picture-box pixels and draw each
' stroke twice, on screen and into an off-screen bitmap.
Imports Interlink.ePad.ePadCore
Imports Interlink.ePad.ePadVision
Imports System.Drawing.Imaging

Public Class Form1


    ''' <summary>
    ''' g_fConnected is set once a provider is open with at least one device, and g_fOpened once a
    ''' device is open; together they choose the branch taken in ClickFor_cmdOpenDevice.
    ''' </summary>
    Private g_fConnected As Boolean = False
    Private g_fOpened As Boolean = False
    ''' <summary>
    ''' Raw coordinate range of the open device; the handlers map min..max onto 0..picture width or
    ''' height, so these must be read before any pen data arrives.
    ''' </summary>
    Private g_xMin As Long = 0L
    Private g_xMax As Long = 0L
    Private g_yMin As Long = 0L
    Private g_yMax As Long = 0L
    ''' <summary>
    ''' True when the next pen-down sample starts a new stroke, so a dot is drawn there instead of a
    ''' line from the previous point.
    ''' </summary>
    Private g_fFirstTouch As Boolean = False
    ''' <summary>
    ''' Last scaled point, used as the start of the next line segment.
    ''' </summary>
    Private g_lastX As Long = 0L
    Private g_lastY As Long = 0L
    ''' <summary>
    ''' Name and value for SetDebugParam, which is only sent when the value is "1".
    ''' </summary>
    Private g_sExclusiveCmd As String = ""
    Private g_sOpenVal As String = ""
    Private g_strGUID As String = ""
    Private g_EpadNames(3) As String
    ''' <summary>
    ''' Drawing through this handle reaches only the screen; the same strokes go through imgraph
    ''' into g_bmp, which keeps them.
    ''' </summary>
    Private g_PicGraphics As Graphics

    ''' <summary>
    ''' g_visIndx is the combo index of the Vision entry, or -1 if there is none; g_useVision
    ''' chooses which library a device is opened and closed with.
    ''' </summary>
    Private WithEvents vis As ePadVision
    Private g_ePadVision As ePadVision
    Private g_visIndx As Integer = -1
    Private g_useVision As Boolean = False

    Private g_bmp As Bitmap = Nothing
    Private imgraph As Graphics = Nothing

  
    ''' <summary>
    ''' Clears only the on-screen surface; strokes already drawn into g_bmp stay there.
    ''' </summary>
    Private Sub cmdClear_Click(sender As Object, e As EventArgs) Handles cmdClear.Click

        If g_PicGraphics IsNot Nothing Then
            g_PicGraphics.Clear(Me.picSignature.BackColor)
        End If

    End Sub

    ''' <summary>
    ''' Stores the "classID - description" text of the chosen entry; ClickFor_cmdOpenDevice reads
    ''' the same text again before opening the provider.
    ''' </summary>
    Private Sub cmbDeviceList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDeviceList.SelectedIndexChanged
        Dim iSel As Integer

        iSel = Me.cmbDeviceList.SelectedIndex

        If iSel = -1 Then Exit Sub
        g_strGUID = Me.cmbDeviceList.Items(iSel).ToString

    End Sub

    Private Sub cmdOpenDevice_Click(sender As Object, e As EventArgs) Handles cmdOpenDevice.Click
        ClickFor_cmdOpenDevice()
    End Sub

    ''' <summary>
    ''' Sets the starting state, hooks the ActiveX PadData event and lists each ActiveX provider,
    ''' then asks a temporary ePadVision for its description and adds an entry only when that
    ''' description is non-empty.
    ''' </summary>
    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim ix As Integer, jx As Integer
        Dim strClassID As String, strDescr As String

        g_fConnected = False
        g_fOpened = False
        g_fFirstTouch = True
        g_sExclusiveCmd = "exclusiveOpen"
        g_sOpenVal = "0"
        g_EpadNames(0) = "RS232"
        g_EpadNames(1) = "USB"
        g_EpadNames(2) = "Wedge"

        Me.lblInfo.Text = String.Empty
        Me.cmbDeviceList.SelectedIndex = -1
        Me.cmbDeviceNum.SelectedIndex = -1

        Me.cmdClear.Enabled = False

        With Me.AxGIIEPad1
            AddHandler AxGIIEPad1.PadData, AddressOf axGIIEPad1_PadData
        End With

        ix = AxGIIEPad1.GetNumProviders()

        vis = New ePadVision
        AddHandler vis.SignatureDataEvent, AddressOf SignatureDataHandler

        vis.Close()
        g_visIndx = -1
        g_useVision = False

        For jx = 0 To ix - 1
            ' The provider index is passed as Int16, which the control's methods take.
            strClassID = AxGIIEPad1.GetProviderClassID(Convert.ToInt16(jx))
            strDescr = AxGIIEPad1.GetProviderDescription(strClassID)
            Me.cmbDeviceList.Items.Add(strClassID & " - " & strDescr)
        Next

        strDescr = vis.ProviderDescription
        If strDescr.Length > 0 Then
            ' Items.Add returns the new index, which is kept so a later click can tell the Vision
            ' entry from the ActiveX ones; ix counts it so a Vision-only list still gets a
            ' selection.
            g_visIndx = Me.cmbDeviceList.Items.Add("{AC57EF90-C108-417f-A43B-E01613A93BD5} - " & strDescr)
            ix += 1
        End If


        If ix > 0 Then
            ' Selecting an entry raises SelectedIndexChanged, which fills g_strGUID.
            Me.cmbDeviceList.SelectedIndex = 0
        End If
        ' The temporary object is only used to read the description; a new one is built when the
        ' Vision entry is opened.
        DirectCast(vis, IDisposable).Dispose()
        vis = Nothing

    End Sub

#Region "eVision"
    ''' <summary>
    ''' Handles pen samples from ePadVision. With a range of 0 to 10000, a width of 358 and xAxis
    ''' 2500, X is 358*2500/10000 = 89.5, which CLng rounds to 90.
    ''' </summary>
    Private Sub SignatureDataHandler(ByVal xAxis As Integer, _
                                     ByVal yAxis As Integer, _
                                     ByVal pressure As Integer, _
                                     ByVal timeStamp As Integer)

        Dim X As Long
        Dim Y As Long
        Dim myPen As Pen

        myPen = Pens.Black
        X = CLng((Me.picSignature.Width * (xAxis - g_xMin)) / (g_xMax - g_xMin))
        Y = CLng((Me.picSignature.Height * (yAxis - g_yMin)) / (g_yMax - g_yMin))

        If X > Me.picSignature.Width OrElse X < 0 OrElse Y > Me.picSignature.Height OrElse Y < 0 Then
            ' A point outside the picture box is dropped, as on the ActiveX path.
            Trace.WriteLine("SignatureDataHandler: point is not within range")
            ' g_lastX and g_lastY stay unchanged, so the next in-range pen-down sample draws from
            ' the last point that was inside.
            Exit Sub
        End If
        ' A pen-down sample after a pen-up one only marks a dot, so separate strokes are not
        ' joined.
        If pressure <> 0 Then
            ' this is what happens when the pen is down
            If g_fFirstTouch Then
                g_PicGraphics.DrawLine(myPen, X, Y, X, Y)
                imgraph.DrawLine(myPen, X, Y, X, Y)
                g_fFirstTouch = False
            Else
                g_PicGraphics.DrawLine(myPen, g_lastX, g_lastY, X, Y)
                imgraph.DrawLine(myPen, g_lastX, g_lastY, X, Y)
            End If
        Else
            ' this is what happens when pen is up 
            g_fFirstTouch = True
        End If

        ' Pen-up samples update the last point as well, but the next stroke starts with a dot
        ' anyway.
        g_lastX = X
        g_lastY = Y

    End Sub
#End Region

    ''' <summary>
    ''' Same mapping and drawing as SignatureDataHandler for the ActiveX control, using abs_x, abs_y
    ''' and fTouch; X and Y are checked apart so that each out-of-range axis is traced.
    ''' </summary>
    Private Sub axGIIEPad1_PadData(sender As Object, e As AxGIIEPADLib._DGIIEPadEvents_PadDataEvent)
        Dim X As Long
        Dim Y As Long
        Dim myPen As Pen
        Dim xyValid As Boolean = True

        myPen = Pens.Black
        X = CLng((Me.picSignature.Width * (e.abs_x - g_xMin)) / (g_xMax - g_xMin))
        Y = CLng((Me.picSignature.Height * (e.abs_y - g_yMin)) / (g_yMax - g_yMin))

        If X > Me.picSignature.Width OrElse X < 0 Then
            Trace.WriteLine("axGIIEPad1_PadData: X value is not within range")
            xyValid = False
        End If

        If Y > Me.picSignature.Height OrElse Y < 0 Then
            Trace.WriteLine("axGIIEPad1_PadData : y value is not within range")
            xyValid = False
        End If

        If xyValid = True Then

            If Convert.ToBoolean(e.fTouch) Then
                ' this is what happens when the pen is down
                If g_fFirstTouch Then
                    g_PicGraphics.DrawLine(myPen, X, Y, X, Y)
                    imgraph.DrawLine(myPen, X, Y, X, Y)
                    g_fFirstTouch = False
                Else
                    g_PicGraphics.DrawLine(myPen, g_lastX, g_lastY, X, Y)
                    imgraph.DrawLine(myPen, g_lastX, g_lastY, X, Y)
                End If
            Else
                ' this is what happens when pen is up 
                g_fFirstTouch = True
            End If

            g_lastX = X
            g_lastY = Y
        End If

    End Sub

    ''' <summary>
    ''' Sizes the picture box to half the form width with the pad's aspect ratio, and does nothing
    ''' unless a device is open or when either physical dimension is zero.
    ''' </summary>
    Private Sub ResizePictureBox()
        Dim xRange As Double = 0.0R
        Dim yRange As Double = 0.0R

        If g_fConnected = False Then Exit Sub
        If g_fOpened = False Then Exit Sub

        If g_useVision = True Then
            xRange = vis.PadInfo.SignAreaWidthInInch
            yRange = vis.PadInfo.SignAreaHeightInInch
        Else
            xRange = AxGIIEPad1.ConnGetPhysicalX()
            yRange = AxGIIEPad1.ConnGetPhysicalY()
        End If

        If xRange * yRange <> 0 Then
            Me.picSignature.Width = CInt(Me.Width / 2)
            ' This keeps the pad's aspect ratio: for width 358 on a 5.2 by 3.1 inch pad,
            ' 358*3.1/5.2 = 213.4 gives 213.
            Me.picSignature.Height = CInt(Me.picSignature.Width * yRange / xRange)
            ' A non-null g_PicGraphics means the bitmap and its Graphics were made alongside it,
            ' so all of them are released before new ones are made at the new size.
            If g_PicGraphics IsNot Nothing Then
                g_PicGraphics.Dispose()
                imgraph.Dispose()
                g_bmp.Dispose()
                If picSignature.Image IsNot Nothing Then
                    picSignature.Image.Dispose()
                End If
            End If

            ' The bitmap is cleared to white, so areas the pen never touched are white in it.
            g_bmp = New Bitmap(Me.picSignature.Width, Me.picSignature.Height, PixelFormat.Format24bppRgb)
            g_PicGraphics = Me.picSignature.CreateGraphics()
            imgraph = Graphics.FromImage(g_bmp)
            imgraph.Clear(Color.White)
        End If

    End Sub

    ''' <summary>
    ''' One button drives three steps: close when both flags are set, open a device when only a
    ''' provider is open, or open the selected provider.
    ''' </summary>
    Private Sub ClickFor_cmdOpenDevice()
        Dim stat As Boolean = False
        Dim iResult As Int32

        If g_fConnected AndAlso g_fOpened Then

            If g_useVision = True Then
                vis.Close()
                g_useVision = False
                DirectCast(vis, IDisposable).Dispose()
                vis = Nothing
            Else
                AxGIIEPad1.CloseConnection()
                AxGIIEPad1.CloseProvider()
            End If
            If g_PicGraphics IsNot Nothing Then
                g_PicGraphics.Clear(Me.picSignature.BackColor)
            End If

            g_fConnected = False
            g_fOpened = False
            Me.cmbDeviceList.Enabled = True
            Me.cmbDeviceNum.Items.Clear()
            Me.cmbDeviceNum.Text = ""
            Me.cmdOpenDevice.Text = "Select Provider"
            Me.cmbDeviceList.Enabled = True
            Me.cmbDeviceNum.Enabled = False
            Me.cmdOpenDevice.Enabled = True
            Me.cmdClear.Enabled = False
            Me.cmdReset.Enabled = False
            Me.lblInfo.Text = ""

            Exit Sub
        End If

        ' A provider is open, so the chosen entry in cmbDeviceNum is the device number to open.
        If g_fConnected Then
            Me.cmdOpenDevice.Enabled = False

            If g_sOpenVal = "1" Then
                iResult = AxGIIEPad1.SetDebugParam(g_sExclusiveCmd, g_sOpenVal)
            End If

            Dim dx As Integer = Me.cmbDeviceNum.SelectedIndex

            ' No device chosen: the button is enabled again and nothing is opened.
            If dx = -1 Then
                Me.cmdOpenDevice.Enabled = True
                Exit Sub
            End If
            If (g_useVision) Then
                Try
                    If vis Is Nothing Then
                        vis = New ePadVision
                        AddHandler vis.SignatureDataEvent, AddressOf SignatureDataHandler
                        g_ePadVision = vis
                    End If

                    ' On the Vision path a failed open raises ePadException, which is caught below
                    ' with a message.
                    vis.Open(dx)
                    ' Read after Open; both handlers divide by max minus min.
                    g_xMin = vis.SignatureDataRange.XRange.Min
                    g_xMax = vis.SignatureDataRange.XRange.Max
                    g_yMin = vis.SignatureDataRange.YRange.Min
                    g_yMax = vis.SignatureDataRange.YRange.Max

                    g_fOpened = True
                    Me.cmbDeviceList.Enabled = False
                    Me.cmdOpenDevice.Text = "---"
                    Dim strInfo As String = "Device is " + Convert.ToString(Math.Round(vis.PadInfo.SignAreaWidthInInch, 2)) + " inches by "
                    strInfo = (strInfo + Convert.ToString(Math.Round(vis.PadInfo.SignAreaHeightInInch, 2))) + " inches"
                    Me.lblInfo.Text = strInfo
                    ResizePictureBox()
                    Me.cmbDeviceNum.Enabled = False
                Catch ex As ePadException
                    Me.cmdOpenDevice.Enabled = False
                    MessageBox.Show("ePadVision Open failed")
                End Try
            Else


                ' The control returns a number, and nonzero counts as success.
                stat = Convert.ToBoolean(AxGIIEPad1.OpenConnection(Convert.ToInt16(dx)))
                If stat Then

                    'Retrieve signature range
                    g_xMin = AxGIIEPad1.ConnGetDataRangeMinX()
                    g_xMax = AxGIIEPad1.ConnGetDataRangeMaxX()
                    g_yMin = AxGIIEPad1.ConnGetDataRangeMinY()
                    g_yMax = AxGIIEPad1.ConnGetDataRangeMaxY()

                    g_fOpened = True
                    Me.cmbDeviceList.Enabled = False
                    Me.cmdOpenDevice.Text = "---"
                    Dim strInfo As String = "Device is " + Convert.ToString(Math.Round(AxGIIEPad1.ConnGetPhysicalX, 2)) + " inches by "
                    strInfo = (strInfo + Convert.ToString(Math.Round(AxGIIEPad1.ConnGetPhysicalY, 2))) + " inches"
                    Me.lblInfo.Text = strInfo

                    ResizePictureBox()

                    Me.cmbDeviceNum.Enabled = False
                Else
                    Me.cmdOpenDevice.Enabled = False
                End If
            End If
        Else 'provider not open

            ' No provider is open yet; the Vision entry and the ActiveX entries are opened in
            ' different ways.
            Dim ix As Integer = Me.cmbDeviceList.SelectedIndex
            If (ix = g_visIndx) Then
                If vis Is Nothing Then
                    vis = New ePadVision
                    AddHandler vis.SignatureDataEvent, AddressOf SignatureDataHandler
                    g_ePadVision = vis
                End If

                ' Entries are named by index, and that index is what is later passed to Open or
                ' OpenConnection.
                Dim cx As Int32 = vis.DeviceCount
                Me.cmbDeviceNum.Items.Clear()
                Dim jx As Int64
                For jx = 0 To cx - 1
                    Me.cmbDeviceNum.Items.Add("Dev -" & jx.ToString)
                Next

                ' Only a provider with at least one device moves the form to the connected state,
                ' and only then is the Vision path chosen.
                If cx > 0 Then
                    g_fConnected = True
                    Me.cmbDeviceList.Enabled = False
                    Me.cmdClear.Enabled = True
                    Me.cmdReset.Enabled = True
                    Me.cmbDeviceNum.SelectedIndex = 0
                    Me.cmbDeviceNum.Enabled = True
                    Me.cmdOpenDevice.Text = "Open Device"
                    g_useVision = True
                End If
            Else

                ix = Me.cmbDeviceList.SelectedIndex
                If ix <> -1 Then
                    g_strGUID = Me.cmbDeviceList.Items(Me.cmbDeviceList.SelectedIndex).ToString

                    ' When the provider opens but reports no devices it is closed again, so the
                    ' form stays unconnected.
                    If Convert.ToBoolean(AxGIIEPad1.OpenProvider(g_strGUID)) Then
                        Dim cx As Int32 = AxGIIEPad1.GetNumDevices
                        Me.cmbDeviceNum.Items.Clear()
                        Dim jx As Int64
                        For jx = 0 To cx - 1
                            Me.cmbDeviceNum.Items.Add("Dev -" & jx.ToString)
                        Next
                        If cx > 0 Then
                            g_fConnected = True
                            Me.cmbDeviceList.Enabled = False
                            Me.cmdClear.Enabled = True
                            Me.cmdReset.Enabled = True
                            Me.cmbDeviceNum.SelectedIndex = 0
                            Me.cmbDeviceNum.Enabled = True
                            Me.cmdOpenDevice.Text = "Open Device"
                        Else
                            AxGIIEPad1.CloseProvider()
                        End If

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases the open device or Vision object and then the provider before the form goes away.
    ''' </summary>
    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        If g_fOpened OrElse g_fConnected Then
            If g_useVision = True Then
                vis.Close()
                g_useVision = False
                DirectCast(vis, IDisposable).Dispose()
                vis = Nothing
            Else
                AxGIIEPad1.CloseConnection()

            End If
        End If
        If g_fConnected = True Then
            AxGIIEPad1.CloseProvider()
        End If
    End Sub

    ''' <summary>
    ''' Setting both flags makes ClickFor_cmdOpenDevice take its close branch and return to provider
    ''' selection; with g_sOpenVal set to "2", later opens skip SetDebugParam.
    ''' </summary>
    Private Sub cmdReset_Click(sender As Object, e As EventArgs) Handles cmdReset.Click

        g_fConnected = True
        g_fOpened = True
        g_sOpenVal = "2"
        ClickFor_cmdOpenDevice()
    End Sub
End Class
