' Loads geocaches from a GPX file the user picks, lists them in a grid and marks each one on the
' map as a coloured pushpin. A load click gets a path from Getfilename, clears the old rows and
' pins in LoescheCaches, parses the file in LadeCaches, draws the result in DrawPins and then
' binds it to the grid. The field lstCaches is the one list shared by loading, clearing and the
' grid. Other buttons open a help dialog, clear everything, or switch the map between road and
' aerial views. Double-clicking a row centres the map on that cache.
Imports System
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml
Imports System.Windows.Input
Imports Microsoft.Maps.MapControl.WPF
Imports Microsoft.Maps

Public Class MainWindow
    ''' <summary>
    ''' Holds the caches now shown. Each load replaces it with a new list, and a clear empties it in
    ''' place.
    ''' </summary>
    Dim lstCaches As List(Of cache) = New List(Of cache)

    Public Sub New()
        InitializeComponent()
        ' The map takes focus at start-up, so keyboard input pans and zooms it at once.
        myMap.Focus()
    End Sub

    Private Sub btnHilfe_Click(sender As Object, e As RoutedEventArgs) Handles btnHilfe.Click
        Dim hilfeFenster As New hilfe
        ' ShowDialog blocks until the help window is closed.
        hilfeFenster.ShowDialog()
    End Sub

    Private Sub btnLaden_Click(sender As Object, e As RoutedEventArgs) Handles btnLaden.Click
        Dim strfile As String = Getfilename()
        ' An empty name means the dialog was cancelled, and the current caches stay as they are.
        If strfile = "" Then Exit Sub
        Dim cursorHerkunft As Input.Cursor = Me.Cursor
        Me.Cursor = Input.Cursors.Wait
        ' Old pins and rows are removed before parsing, so a file that fails to load leaves the
        ' map and grid empty.
        LoescheCaches()
        lstCaches = LadeCaches(strfile)
        DrawPins(lstCaches)
        ' The grid is rebound because LadeCaches returns a new list object rather than filling the
        ' old one.
        dgvCaches.ItemsSource = lstCaches
        Me.Cursor = cursorHerkunft
    End Sub

    Private Sub btnLoeschen_Click(sender As Object, e As RoutedEventArgs) Handles btnLoeschen.Click
        LoescheCaches()
    End Sub

    Private Sub btnSatStreet_Click(sender As Object, e As RoutedEventArgs) Handles btnSatStreet.Click
        ' The button's caption serves as the mode flag: "Satellit" means road view is showing.
        ' Each click swaps both the map mode and the caption, and AerialMode(True) shows labels
        ' over the imagery.
        If btnSatStreet.Content = "Satellit" Then
            myMap.Mode = New AerialMode(True)
            btnSatStreet.Content = "Straße"
        Else
            myMap.Mode = New RoadMode()
            btnSatStreet.Content = "Satellit"
        End If
    End Sub

    Private Function Getfilename() As String
        Dim strFileName As String = ""
        Dim openFileDlg As New Microsoft.Win32.OpenFileDialog()
        openFileDlg.Filter = "gpx-Dateien|*.gpx"
        openFileDlg.Multiselect = False
        ' ShowDialog returns a nullable Boolean, and only an explicit True counts. Closing or
        ' cancelling the dialog returns the empty string.
        If openFileDlg.ShowDialog() = True Then
            strFileName = openFileDlg.FileName
        End If
        Return strFileName
    End Function

    Private Sub LoescheCaches()
        lstCaches.Clear()
        ' The grid is pointed at the emptied list and refreshed, since the list raises no change
        ' of its own, so it shows no stale rows.
        dgvCaches.ItemsSource = lstCaches
        dgvCaches.Items.Refresh()
        ' Clearing the map's children removes every pushpin that DrawPins added.
        myMap.Children.Clear()
    End Sub

    Private Sub Row_MouseDoubleClick()
        ' Does nothing when the grid is empty or has no current row. Otherwise it centres the map
        ' on that row's coordinates at zoom level 14.
        If dgvCaches.Items.Count > 0 Then
            If Not (dgvCaches.CurrentItem Is Nothing) Then
                Dim cacheDCItem As cache = CType(dgvCaches.CurrentItem, cache)
                Dim dclocation As New Microsoft.Maps.MapControl.WPF.Location()
                dclocation.Latitude = cacheDCItem.Lat
                dclocation.Longitude = cacheDCItem.Lon
                myMap.Center = dclocation
                myMap.ZoomLevel = 14
            End If
        End If
    End Sub

    Private Sub DrawPins(ByVal lstCaches As List(Of cache))
        For Each cacheItem As cache In lstCaches
            Dim pinLocation As New Microsoft.Maps.MapControl.WPF.Location()
            pinLocation.Latitude = cacheItem.Lat
            pinLocation.Longitude = cacheItem.Lon
            Dim myPin As New Pushpin
            ' The pin colour comes from an exact match on the type text. For example,
            ' "Multi-cache" gives yellow, while any other or empty type, such as "Mystery", falls
            ' through to gray.
            Select Case cacheItem.GCType
                Case "Traditional Cache", "Letterbox Hybrid"
                    myPin.Background = Brushes.Green
                Case "Multi-cache"
                    myPin.Background = Brushes.Yellow
                Case "Unknown Cache", "Wherigo Cache"
                    myPin.Background = Brushes.Blue
                Case "Virtual Cache", "Webcam Cache", "Earthcache"
                    myPin.Background = Brushes.White
                Case "Event Cache", "Mega-Event Cache", "Giga-Event Cache", "Cache In Trash Out Event"
                    myPin.Background = Brushes.Red
                Case Else
                    myPin.Background = Brushes.Gray
            End Select
            myPin.Location = pinLocation
            ' The tooltip shows the code, name and type on three lines.
            myPin.ToolTip = cacheItem.GCCode + vbCrLf + cacheItem.GCName + vbCrLf + cacheItem.GCType
            myMap.Children.Add(myPin)
        Next
    End Sub

    ''' <summary>
    ''' Reads only the wpt children of the top-level gpx element and matches element names together
    ''' with their groundspeak prefix. It returns one cache per waypoint holding its code, name,
    ''' type and coordinates. The other values it reads go into locals declared once for the whole
    ''' file, so they carry over from one waypoint to the next.
    ''' </summary>
    Private Function LadeCaches(ByVal strfile As String) As List(Of cache)
        Dim xnAttr As Xml.XmlAttribute
        Dim gctime As Date = Now
        Dim gcavailable As String = ""
        Dim gcarchived As String = ""
        Dim gcowner As String = ""
        Dim gccontainer As String = ""
        Dim gcdifficulty As String = ""
        Dim gcterrain As String = ""
        Dim gccountry As String = ""
        Dim gcstate As String = ""
        Dim gchints As String = ""
        Dim gclogid As String = ""
        Dim gclogdate As String = ""
        Dim gclogtext As String = ""

        Dim cacheItem As New cache()
        Dim lstLoadCaches As New List(Of cache)
        Dim xdoc As New XmlDocument()
        ' With no resolver set, the loader fetches no external DTDs or entities that the file
        ' refers to.
        xdoc.XmlResolver = Nothing
        Try
            xdoc.Load(strfile)
        Catch ex As Exception
            ' Any load or parse error yields an empty list instead of an exception, so the caller
            ' just draws nothing.
            Return lstLoadCaches
        End Try
        For Each Node As XmlNode In xdoc.ChildNodes
            If Node.Name = "gpx" Then
                For Each SubNode As XmlNode In Node.ChildNodes
                    If SubNode.Name = "wpt" Then
                        ' Declared here, so each waypoint starts from an empty code, name and type
                        ' and zero coordinates.
                        Dim lon As Single = 0.0
                        Dim lat As Single = 0.0
                        Dim gccode As String = ""
                        Dim gcname As String = ""
                        Dim gctype As String = ""
                        For Each xnAttr In SubNode.Attributes
                            If xnAttr.Name = "lon" Then
                                ' Val always reads a decimal point, whatever the machine's
                                ' culture, as GPX writes it. For example, "52.5" reads as 52.5.
                                lon = Val(xnAttr.Value)
                            ElseIf xnAttr.Name = "lat" Then
                                lat = Val(xnAttr.Value)
                            End If
                        Next
                        For Each subSubnode In SubNode.ChildNodes
                            Select Case subSubnode.Name
                                Case "time"
                                    ' Only the first ten characters of the time text are kept, and
                                    ' they are converted to Date implicitly.
                                    gctime = Mid(subSubnode.innertext, 1, 10)
                                Case "name"
                                    gccode = subSubnode.innertext
                                Case "groundspeak:cache"
                                    ' These loop variables are typed Object, so getAttribute and
                                    ' innertext bind at run time. getAttribute works because these
                                    ' nodes are elements.
                                    gcavailable = subSubnode.getAttribute("available")
                                    gcarchived = subSubnode.getAttribute("archived")
                                    For Each gcItem In subSubnode.ChildNodes
                                        Select Case gcItem.name
                                            Case "groundspeak:name"
                                                gcname = Translate_UTF(gcItem.innertext)
                                            Case "groundspeak:placed_by"
                                                gcowner = gcItem.innertext
                                            Case "groundspeak:type"
                                                gctype = gcItem.innertext
                                            Case "groundspeak:container"
                                                gccontainer = gcItem.innertext
                                            Case "groundspeak:difficulty"
                                                ' Val turns the text into a number, which is stored
                                                ' back as a string. For example, "2.5" stays "2.5"
                                                ' and "abc" becomes "0".
                                                gcdifficulty = Val(gcItem.innertext)
                                            Case "groundspeak:terrain"
                                                gcterrain = Val(gcItem.innertext)
                                            Case "groundspeak:country"
                                                gccountry = gcItem.innertext
                                            Case "groundspeak:state"
                                                gcstate = gcItem.innertext
                                            Case "groundspeak:encoded_hints"
                                                gchints = Translate_UTF(gcItem.innertext)
                                            Case "groundspeak:logs"
                                                ' Each log overwrites the previous one, so after the
                                                ' loop only the last log's id, date and text remain.
                                                For Each gclogs In gcItem.ChildNodes
                                                    Select Case gclogs.name
                                                        Case "groundspeak:log"
                                                            gclogid = CLng(gclogs.getAttribute("id"))
                                                            For Each gclogsItem In gclogs.ChildNodes
                                                                Select Case gclogsItem.name
                                                                    Case "groundspeak:date"
                                                                        gclogdate = gclogsItem.innertext
                                                                    Case "groundspeak:text"
                                                                        gclogtext = Translate_UTF(gclogsItem.innertext)
                                                                End Select
                                                            Next
                                                    End Select
                                                Next
                                        End Select
                                    Next
                            End Select
                        Next
                        ' A fresh cache object is made for each waypoint, so the list entries
                        ' never share one instance.
                        cacheItem = New cache()
                        cacheItem.GCCode = gccode
                        cacheItem.GCName = gcname
                        cacheItem.GCType = gctype
                        cacheItem.Lat = lat
                        cacheItem.Lon = lon
                        lstLoadCaches.Add(cacheItem)
                    End If
                Next
            End If
        Next
        Return lstLoadCaches
    End Function

    ''' <summary>
    ''' Applies fixed text replacements in the order listed, each turning a short character sequence
    ''' into one character. Text containing none of these sequences comes back unchanged.
    ''' </summary>
    Private Function Translate_UTF(ByVal strText As String) As String
        strText = Replace(strText, "Ã ", "à")
        strText = Replace(strText, "Ã„", "Ä")
        strText = Replace(strText, "Ã¤", "ä")
        strText = Replace(strText, "Ã‡", "Ç")
        strText = Replace(strText, "Ã§", "ç")
        strText = Replace(strText, "Ã‰", "É")
        strText = Replace(strText, "Ã©", "é")
        strText = Replace(strText, "Ãª", "ê")
        strText = Replace(strText, "Ãˆ", "È")
        strText = Replace(strText, "Ã¨", "è")
        strText = Replace(strText, "Ã˜", "Ø")
        strText = Replace(strText, "Ã¸", "ø")
        strText = Replace(strText, "Ã¶", "ö")
        strText = Replace(strText, "ÃŸ", "ß")
        strText = Replace(strText, "Ãœ", "Ü")
        strText = Replace(strText, "Ã¼", "ü")
        strText = Replace(strText, "Ã½", "ý")
        strText = Replace(strText, "â€", "-")
        Return strText
    End Function
End Class
