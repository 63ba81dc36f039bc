Imports System
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Net.Mail
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps

Imports QuabeLix.Database.DB
Imports QuabeLix.Database.Library
Imports QuabeLix.Database.Settings
Imports QuabeLix.Utilities
Imports System.IO.Packaging
Imports System.Xml
Imports System.Windows.Annotations


Partial Public Class RecipePrintPanel

#Region "Events"
    Public Event Print()
    ''' <summary>
    ''' Raised by Cancel_Click after the preview package has been released, including after a
    ''' confirmed print.
    ''' </summary>
    Public Event Cancel()
#End Region

#Region "Fields"
    ''' <summary>
    ''' All layout choices made in this panel; passed to RecipeDisplay on every rebuild and read
    ''' back for orientation when printing.
    ''' </summary>
    Private _displayTicket As New DisplayTicket
    ''' <summary>
    ''' Printer chosen in PrintQueueComboBox; Nothing when no item is selected, in which case the
    ''' print dialog keeps its own default queue.
    ''' </summary>
    Private _currentPrintQueue As PrintQueue
    Private _previewDocument As XpsDocument
    ''' <summary>
    ''' Paginated preview shown in the viewer; Print_Click prints it directly, so it must come from
    ''' a LoadDocument call made before printing.
    ''' </summary>
    Private _fds As FixedDocumentSequence
    ''' <summary>
    ''' Used as the print job description; set to the recipe name.
    ''' </summary>
    Private _description As String
    Private _recipe As Recipe
    ''' <summary>
    ''' Gate for UpdateDocument: while False, settings changes are stored but the preview is not
    ''' rebuilt.
    ''' </summary>
    Private _doUpdate As Boolean = True
    ''' <summary>
    ''' Saves _doUpdate around blocks that change several controls, so nested handlers that also
    ''' push and pop restore the outer value rather than forcing True.
    ''' </summary>
    Private _previousDoUpdate As New Stack(Of Boolean)
#End Region

#Region "Initialization"
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Copies only the three ingredient and description text flags from dt; page, style and section
    ''' settings already in _displayTicket are kept.
    ''' </summary>
    Public Sub Reinitialize(ByVal dt As DisplayTicket)
        With _displayTicket
            .DescriptionItalic = dt.DescriptionItalic
            .HighlightIngredients = dt.HighlightIngredients
            .IngredientsBold = dt.IngredientsBold
        End With
        ' The printers are listed on the first print. Selecting the default one loads its paper
        ' sizes and orientations.
        If PrintQueueComboBox.Items.Count = 0 Then
            ' Compared by full name below, because the queue objects from a new LocalPrintServer
            ' are different instances from the default queue object.
            Dim defaultQueueName = LocalPrintServer.GetDefaultPrintQueue().FullName
            ' Local and connected network queues are listed; selecting the default item fires
            ' PrintQueueComboBox_SelectionChanged, which loads paper sizes and orientations for
            ' it.
            For Each queue In New LocalPrintServer().GetPrintQueues(New EnumeratedPrintQueueTypes() {EnumeratedPrintQueueTypes.Local, EnumeratedPrintQueueTypes.Connections})
                Dim newItem As New ComboBoxItem With {.Content = queue.FullName, .Tag = queue}
                PrintQueueComboBox.Items.Add(newItem)
                If queue.FullName = defaultQueueName Then newItem.IsSelected = True
            Next
        End If
        InitializeStyleComboBox()
        InitializeColorSchemeComboBox()
    End Sub

    ''' <summary>
    ''' Rebuilds the style list sorted by name. The item keeps the style that was already selected,
    ''' if it still exists; otherwise it uses the user's saved SelectedStyleID, and otherwise the
    ''' first entry.
    ''' </summary>
    Private Sub InitializeStyleComboBox()
        Dim selectedItem As ComboBoxItem = Nothing
        Dim selectedStyleID As Integer = 0
        If StyleComboBox.SelectedItem IsNot Nothing Then
            ' Remembered before Clear, because clearing the items drops the selection.
            selectedStyleID = CType(CType(StyleComboBox.SelectedItem, ComboBoxItem).Tag, Integer)
        End If
        StyleComboBox.Items.Clear()
        Dim newItem As ComboBoxItem = Nothing
        For Each availableStyle As QuabeLix.Database.Settings.Style In (From s As QuabeLix.Database.Settings.Style In QuabeLix.Database.Settings.Style.Styles.Values Order By s.Name)
            newItem = New ComboBoxItem
            newItem.Content = availableStyle.Name
            newItem.Tag = availableStyle.StyleID
            StyleComboBox.Items.Add(newItem)
            ' A match on the current selection is assigned without checking, so it overrides an
            ' earlier match on the saved setting.
            If availableStyle.StyleID = selectedStyleID Then
                selectedItem = newItem
            End If
            ' The saved setting is used only when nothing has matched so far in the loop.
            If selectedItem Is Nothing AndAlso availableStyle.StyleID = UserSetting.UserSettings.Item("SelectedStyleID").IntegerValue Then
                selectedItem = newItem
            End If
        Next
        If selectedItem IsNot Nothing Then
            StyleComboBox.SelectedItem = selectedItem
        Else
            StyleComboBox.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Same precedence as InitializeStyleComboBox: the current scheme first, then the saved
    ''' SelectedColorSchemeID, then the first entry by name.
    ''' </summary>
    Private Sub InitializeColorSchemeComboBox()
        Dim selectedColorSchemeID As Integer = 0
        If ColorSchemeComboBox.SelectedItem IsNot Nothing Then
            selectedColorSchemeID = CType(CType(ColorSchemeComboBox.SelectedItem, ComboBoxItem).Tag, Integer)
        End If
        ColorSchemeComboBox.Items.Clear()
        Dim selectedItem As ComboBoxItem = Nothing
        Dim newItem As ComboBoxItem = Nothing
        For Each availableScheme As ColorScheme In (From cs As ColorScheme In ColorScheme.ColorSchemes.Values Order By cs.Name)
            newItem = New ComboBoxItem
            newItem.Content = availableScheme.Name
            newItem.Tag = availableScheme.ColorSchemeID
            ColorSchemeComboBox.Items.Add(newItem)
            If availableScheme.ColorSchemeID = selectedColorSchemeID Then
                selectedItem = newItem
            End If
            If selectedItem Is Nothing AndAlso availableScheme.ColorSchemeID = UserSetting.UserSettings.Item("SelectedColorSchemeID").IntegerValue Then
                selectedItem = newItem
            End If
        Next
        If selectedItem IsNot Nothing Then
            ColorSchemeComboBox.SelectedItem = selectedItem
        Else
            ColorSchemeComboBox.SelectedIndex = 0
        End If
        ' Turns rebuilds back on once both style lists are filled, so later selection changes
        ' refresh the preview.
        _doUpdate = True
    End Sub

    ''' <summary>
    ''' Rebuilds the preview from the stored recipe. It does nothing until LoadDocument has supplied
    ''' a recipe, or while a handler has _doUpdate switched off.
    ''' </summary>
    Private Sub UpdateDocument()
        If _doUpdate AndAlso _recipe IsNot Nothing Then
            ' The viewer lets go of the old sequence before Cleanup unregisters the package it
            ' came from.
            uxDocumentViewer.Document = Nothing
            Cleanup()
            LoadDocument(_recipe)
        End If
    End Sub
#End Region

#Region "Page Settings"
    ''' <summary>
    ''' Loads the orientation and paper size options the selected printer reports, and rebuilds the
    ''' preview only once at the end. Filling the other combo boxes fires their handlers, but their
    ''' UpdateDocument calls do nothing while _doUpdate is False.
    ''' </summary>
    Private Sub PrintQueueComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        _previousDoUpdate.Push(_doUpdate)
        _doUpdate = False
        If PrintQueueComboBox.SelectedItem Is Nothing Then
            _currentPrintQueue = Nothing
        Else
            Try
                Dim selectedComboBoxItem As ComboBoxItem = DirectCast(PrintQueueComboBox.SelectedItem, ComboBoxItem)
                Dim selectedPrintQueue As PrintQueue = DirectCast(selectedComboBoxItem.Tag, PrintQueue)

                Me._currentPrintQueue = selectedPrintQueue

                Dim printTicket As PrintTicket = selectedPrintQueue.DefaultPrintTicket


                ' The capabilities are requested against an empty PrintTicket, and the returned
                ' Print Schema XML is queried with XPath.
                Dim capabilitiesStream As System.IO.MemoryStream = selectedPrintQueue.GetPrintCapabilitiesAsXml(New PrintTicket)
                Dim xmlDocument As New XmlDocument
                xmlDocument.Load(capabilitiesStream)
                Dim nsmgr As New XmlNamespaceManager(xmlDocument.NameTable)
                ' Registers the root element's own prefix so the psf: XPath below resolves, which
                ' assumes the document declares the Print Schema framework namespace as its root
                ' prefix.
                nsmgr.AddNamespace(xmlDocument.DocumentElement.Prefix, xmlDocument.DocumentElement.NamespaceURI)

                Dim itemNodeList As XmlNodeList

                Try
                    itemNodeList = xmlDocument.SelectNodes("//psf:Feature[@name='psk:PageOrientation']/psf:Option", nsmgr)
                    PageOrientationComboBox.Items.Clear()
                    ' Portrait is always selected when listed; Landscape is selected only if
                    ' nothing is selected yet, so with both present the preview starts in
                    ' portrait.
                    For Each item As XmlNode In itemNodeList
                        Try
                            ' A missing name attribute throws here and that option is silently
                            ' skipped.
                            Select Case item.Attributes.ItemOf("name").Value
                                Case "psk:Landscape"
                                    Dim newItem As New ComboBoxItem
                                    newItem.Content = "Landscape Orientation"
                                    newItem.Tag = PageOrientation.Landscape
                                    PageOrientationComboBox.Items.Add(newItem)
                                    If PageOrientationComboBox.SelectedItem Is Nothing Then
                                        newItem.IsSelected = True
                                    End If
                                Case "psk:Portrait"
                                    Dim newItem As New ComboBoxItem
                                    newItem.Content = "Portrait Orientation"
                                    newItem.Tag = PageOrientation.Portrait
                                    PageOrientationComboBox.Items.Add(newItem)
                                    newItem.IsSelected = True
                                Case "psk:ReverseLandscape"

                                Case "psk:ReversePortrait"

                            End Select
                        Catch ex As Exception
                            'Just ignore the error.
                        End Try
                    Next
                Catch ex As XmlException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Error retrieving page orientation capabilities", ex.Message)
                End Try

                'Setup the Media Sizes
                Try
                    itemNodeList = xmlDocument.SelectNodes("//psf:Feature[@name='psk:PageMediaSize']/psf:Option", nsmgr)
                    PageMediaSizeComboBox.Items.Clear()
                    For Each itemNode As XmlNode In itemNodeList
                        ' Width and height come from the capabilities in microns, the Print Schema
                        ' unit, so 25400 equals one inch; for example, US Letter reads as 215900
                        ' by 279400.
                        Dim mediaSize As New MediaSize
                        Try
                            mediaSize.Name = itemNode.Attributes.ItemOf("name").Value
                            For Each infoNode As XmlNode In itemNode.ChildNodes
                                Dim infoPropertyName As String = infoNode.Attributes.ItemOf("name").Value
                                Select Case infoPropertyName
                                    Case "psk:DisplayName"
                                        mediaSize.DisplayName = infoNode.FirstChild.FirstChild.Value
                                    Case "psk:MediaSizeWidth"
                                        ' A value that is not an integer throws, and the catch
                                        ' below drops the whole paper size from the list.
                                        mediaSize.Width = CType(infoNode.FirstChild.FirstChild.Value, Integer)
                                    Case "psk:MediaSizeHeight"
                                        mediaSize.Height = CType(infoNode.FirstChild.FirstChild.Value, Integer)
                                End Select
                            Next
                            Dim newItem As New ComboBoxItem
                            newItem.Content = mediaSize.DisplayName
                            newItem.Tag = mediaSize
                            PageMediaSizeComboBox.Items.Add(newItem)
                            ' US Letter is preselected when the printer offers it; selecting it
                            ' fires PageMediaSizeComboBox_SelectionChanged, which may also change
                            ' orientation.
                            If mediaSize.Name IsNot Nothing AndAlso mediaSize.Name = "psk:NorthAmericaLetter" Then
                                newItem.IsSelected = True
                            End If
                        Catch ex As Exception
                            'Just ignore the media size.
                        End Try
                    Next
                Catch ex As XmlException
                    ErrorBox.ShowErrorBox(My.Application.MainWindow, "Error retrieving paper size capabilities", ex.Message)
                End Try

            Catch ex As PrintQueueException
                ErrorBox.ShowErrorBox(My.Application.MainWindow, "Error retrieving print capabilities", ex.Message)
            End Try
        End If
        ' Restores the saved gate value, then does the single rebuild for the whole printer
        ' change.
        _doUpdate = _previousDoUpdate.Pop
        UpdateDocument()
    End Sub


    Private Sub PageMediaSizeComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If PageMediaSizeComboBox.SelectedItem IsNot Nothing Then
            Dim selectedComboBoxItem As ComboBoxItem = DirectCast(PageMediaSizeComboBox.SelectedItem, ComboBoxItem)
            Dim selectedSize As MediaSize = DirectCast(selectedComboBoxItem.Tag, MediaSize)
            _previousDoUpdate.Push(_doUpdate)
            _doUpdate = False
            _displayTicket.PageSize = selectedSize

            ' Area in square inches picks the orientation. Letter gives 8.5 × 11 = 93.5, which is
            ' not below 50, so it is Portrait. A 4 by 6 card gives 4 × 6 = 24, so Landscape is
            ' chosen. Setting IsSelected runs the orientation handler, whose rebuild is held back
            ' here.
            If (selectedSize.Height / 25400 * (selectedSize.Width / 25400)) < 50 Then
                For Each orientationItem As ComboBoxItem In PageOrientationComboBox.Items
                    If CInt(orientationItem.Tag) = PageOrientation.Landscape Then
                        orientationItem.IsSelected = True
                    End If
                Next
            Else
                For Each orientationItem As ComboBoxItem In PageOrientationComboBox.Items
                    If CInt(orientationItem.Tag) = PageOrientation.Portrait Then
                        orientationItem.IsSelected = True
                    End If
                Next
            End If
            'Set the zoom.
            If uxDocumentViewer.ActualWidth > selectedSize.PixelWidth AndAlso (uxDocumentViewer.ActualHeight) - 35 > selectedSize.PixelHeight Then
                uxDocumentViewer.Zoom = 100
            Else
                uxDocumentViewer.FitToMaxPagesAcross(1)
            End If
            _doUpdate = _previousDoUpdate.Pop

            UpdateDocument()

        End If
    End Sub

    ''' <summary>
    ''' Stores the orientation. LoadDocument reads it to decide whether the paper width and height
    ''' are swapped.
    ''' </summary>
    Private Sub PageOrientationComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If PageOrientationComboBox.SelectedItem IsNot Nothing Then
            Dim selectedComboBoxItem As ComboBoxItem = DirectCast(PageOrientationComboBox.SelectedItem, ComboBoxItem)
            Dim selectedOrientation As PageOrientation = CType(selectedComboBoxItem.Tag, PageOrientation)
            _displayTicket.PageOrientation = selectedOrientation
        End If
        UpdateDocument()
    End Sub

    Private Sub MarginsComboBox_SelectionChanged()
        If MarginsComboBox.SelectedItem IsNot Nothing Then
            ' Each margin item's Tag holds a Thickness, so presets and the custom entry are
            ' handled the same way.
            _displayTicket.PageMargin = DirectCast(DirectCast(MarginsComboBox.SelectedItem, ComboBoxItem).Tag, Thickness)
            UpdateDocument()
        End If
    End Sub

    ''' <summary>
    ''' Opens the margin dialog prefilled with the current margins. On OK it adds a custom entry
    ''' labelled in inches and selects it, which fires MarginsComboBox_SelectionChanged and rebuilds
    ''' the preview.
    ''' </summary>
    Private Sub CustomMarginsButton_Click()
        Dim newDialog As New PageMarginsDialog
        newDialog.Owner = My.Application.MainWindow
        newDialog.TopMargin.Value = _displayTicket.PageMargin.Top
        newDialog.BottomMargin.Value = _displayTicket.PageMargin.Bottom
        newDialog.LeftMargin.Value = _displayTicket.PageMargin.Left
        newDialog.RightMargin.Value = _displayTicket.PageMargin.Right
        If newDialog.ShowDialog Then
            Dim newMargin As New Thickness(newDialog.LeftMargin.Value, newDialog.TopMargin.Value, newDialog.RightMargin.Value, newDialog.BottomMargin.Value)
            Dim newContent As String
            ' The label is shortened when margins match: all four at one inch give "Custom (1")",
            ' and 1 inch top and bottom with 0.75 inch sides give "Custom (1", 0.75")".
            If newDialog.TopMargin.Value = newDialog.BottomMargin.Value AndAlso newDialog.LeftMargin.Value = newDialog.RightMargin.Value Then
                If newDialog.TopMargin.Value = newDialog.LeftMargin.Value Then
                    'top = bottom = left = right
                    newContent = "Custom (" & newDialog.TopMargin.InchValue.ToString("0.##") & """)"
                Else
                    'top = bottom, left = right
                    newContent = "Custom (" & newDialog.TopMargin.InchValue.ToString("0.##") & """, " & newDialog.LeftMargin.InchValue.ToString("0.##") & """)"
                End If
            Else
                'four different sizes
                newContent = "Custom (" & newDialog.TopMargin.InchValue.ToString("0.##") & """, " & newDialog.BottomMargin.InchValue.ToString("0.##") & """, " & newDialog.LeftMargin.InchValue.ToString("0.##") & """, " & newDialog.RightMargin.InchValue.ToString("0.##") & """)"
            End If
            Dim newItem As New ComboBoxItem
            newItem.Content = newContent
            newItem.Tag = newMargin
            ' Entries at indices 0 to 3 are kept; a previous custom entry at index 4 is replaced,
            ' so there is never more than one custom item.
            If MarginsComboBox.Items.Count > 4 Then
                MarginsComboBox.Items.RemoveAt(4)
            End If
            MarginsComboBox.Items.Add(newItem)
            MarginsComboBox.SelectedItem = newItem
        End If
    End Sub

#End Region

#Region "Style Settings"
    Private Sub StyleComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If StyleComboBox.SelectedItem IsNot Nothing Then
            ' The Tag holds the StyleID, which is used as the key into the Styles dictionary.
            _displayTicket.Style = QuabeLix.Database.Settings.Style.Styles(CType(CType(StyleComboBox.SelectedItem, ComboBoxItem).Tag, Integer))
        End If
        UpdateDocument()
    End Sub

    Private Sub ColorSchemeComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If ColorSchemeComboBox.SelectedItem IsNot Nothing Then
            _displayTicket.ColorScheme = ColorScheme.ColorSchemes(CType(CType(ColorSchemeComboBox.SelectedItem, ComboBoxItem).Tag, Integer))
            If _displayTicket.ColorScheme.BackgroundColor.IsWhite Then
            End If
        End If
        UpdateDocument()
    End Sub
#End Region

#Region "Page Content"
    ''' <summary>
    ''' Renders r into a fresh in-memory XPS preview and shows it. Page size comes from the ticket's
    ''' paper size, with width and height swapped for landscape.
    ''' </summary>
    Public Sub LoadDocument(ByVal r As Recipe)
        ' The previous package must be unregistered first, because PackageStore.AddPackage rejects
        ' a URI that is already registered.
        Cleanup()
        _recipe = r
        Dim pageWidth, pageHeight As Double
        Dim pageMargin As Thickness
        If MarginsComboBox.SelectedItem Is Nothing Then
            ' With no margin selected, the default is 96 device-independent pixels, which is one
            ' inch on every side.
            pageMargin = New Thickness(96)
        Else
            pageMargin = DirectCast(DirectCast(MarginsComboBox.SelectedItem, ComboBoxItem).Tag, Thickness)
        End If
        Select Case _displayTicket.PageOrientation
            Case PageOrientation.Portrait
                pageWidth = _displayTicket.PageSize.PixelWidth
                pageHeight = _displayTicket.PageSize.PixelHeight
            Case PageOrientation.Landscape
                pageWidth = _displayTicket.PageSize.PixelHeight
                pageHeight = _displayTicket.PageSize.PixelWidth
        End Select

        Dim previewStream As New System.IO.MemoryStream
        Dim pkg As System.IO.Packaging.Package = Package.Open(previewStream, IO.FileMode.Create, IO.FileAccess.ReadWrite)

        ' The package is registered under a fixed URI so the XpsDocument built on it can resolve
        ' its parts; only one preview can exist at a time.
        PackageStore.AddPackage(New Uri("pack://preview.xps"), pkg)
        _previewDocument = New XpsDocument(pkg, System.IO.Packaging.CompressionOption.SuperFast, "pack://preview.xps")
        Dim writer As XpsDocumentWriter = XpsDocument.CreateXpsDocumentWriter(_previewDocument)
        Dim displayer As New RecipeDisplay(_displayTicket)
        displayer.Recipe = r
        Dim fd As FlowDocument = displayer.GetFlowDocument()

        Dim paginator As DocumentPaginator = CType(fd, IDocumentPaginatorSource).DocumentPaginator

        ' The paginator lays the flow content out at the page size in device-independent pixels;
        ' this is what decides the page count printed later.
        paginator.PageSize = New Size(pageWidth, pageHeight)

        writer.Write(paginator)

        ' The FlowDocument is turned into a fixed sequence, so the viewer and the printer get the
        ' same pages.
        _fds = _previewDocument.GetFixedDocumentSequence()
        _description = r.Name
        uxDocumentViewer.Document = _fds
    End Sub

#End Region

#Region "Main Function Buttons"
    ''' <summary>
    ''' Rebuilds the preview with the latest settings and opens the system print dialog, already set
    ''' to this panel's printer, orientation, paper size and page range. It prints the chosen pages,
    ''' then closes the panel.
    ''' </summary>
    Public Sub Print_Click()
        ' Forcing the gate on makes sure the preview is rebuilt even if a handler left it off.
        _doUpdate = True
        UpdateDocument()
        Dim dlg As New System.Windows.Controls.PrintDialog
        If _currentPrintQueue IsNot Nothing Then dlg.PrintQueue = _currentPrintQueue
        dlg.PrintTicket.PageOrientation = _displayTicket.PageOrientation
        If PageMediaSizeComboBox.SelectedItem IsNot Nothing Then
            Dim size As MediaSize = DirectCast(DirectCast(PageMediaSizeComboBox.SelectedItem, ComboBoxItem).Tag, MediaSize)
            Try

                Dim xmlDocument As New XmlDocument
                ' The dialog's ticket XML is edited because the paper chosen here is kept as a
                ' Print Schema option name plus micron sizes. The option name, width and height
                ' are overwritten, and a new PrintTicket is parsed from the saved XML.
                xmlDocument.Load(dlg.PrintTicket.GetXmlStream)
                Dim nsmgr As New XmlNamespaceManager(xmlDocument.NameTable)
                nsmgr.AddNamespace(xmlDocument.DocumentElement.Prefix, xmlDocument.DocumentElement.NamespaceURI)
                Dim itemNodeList As XmlNodeList
                itemNodeList = xmlDocument.SelectNodes("//psf:Feature[@name='psk:PageMediaSize']/psf:Option", nsmgr)

                For Each itemNode As XmlNode In itemNodeList
                    itemNode.Attributes.ItemOf("name").Value = size.Name
                    For Each infoNode As XmlNode In itemNode.ChildNodes
                        Dim infoPropertyName As String = infoNode.Attributes.ItemOf("name").Value
                        Select Case infoPropertyName
                            Case "psk:MediaSizeWidth"
                                infoNode.FirstChild.FirstChild.Value = size.Width.ToString()
                            Case "psk:MediaSizeHeight"
                                infoNode.FirstChild.FirstChild.Value = size.Height.ToString()
                        End Select
                    Next
                Next
                Dim newTicketStream As New MemoryStream
                xmlDocument.Save(newTicketStream)
                ' The stream is rewound after saving so the PrintTicket constructor reads it from
                ' the start.
                newTicketStream.Position = 0
                dlg.PrintTicket = New PrintTicket(newTicketStream)


            Catch ex As PrintQueueException
                ErrorBox.ShowErrorBox(My.Application.MainWindow, "Error setting paper size - Printing may not print correctly.", ex.Message)
            End Try
        End If
        dlg.PageRangeSelection = PageRangeSelection.AllPages
        dlg.MinPage = 1
        ' The page range covers the whole preview, for example 1 to 3 for a three-page recipe; the
        ' user may narrow it in the dialog.
        dlg.MaxPage = CType(_fds.DocumentPaginator.PageCount, UInteger)

        dlg.PageRange = New PageRange(CType(dlg.MinPage, Integer), CType(dlg.MaxPage, Integer))
        dlg.UserPageRangeEnabled = True
        Dim printConfirmed As Boolean? = dlg.ShowDialog
        ' ShowDialog returns a nullable Boolean; And True keeps it nullable, and an If treats
        ' Nothing like False, so only an explicit OK prints.
        If printConfirmed And True Then
            If dlg.PageRangeSelection = PageRangeSelection.AllPages Then
                dlg.PrintDocument(_fds.DocumentPaginator, _description)
            ElseIf dlg.PageRangeSelection = PageRangeSelection.UserPages Then
                ' A user page range is printed by wrapping the preview paginator in
                ' PageRangeDocumentPaginator instead of printing every page.
                dlg.PrintDocument(New PageRangeDocumentPaginator(_fds.DocumentPaginator, dlg.PageRange), _description)
            End If
        End If
        If printConfirmed And True Then
            Me.Cancel_Click()
        End If

    End Sub

    Private Sub Cancel_Click()
        Cleanup()
        RaiseEvent Cancel()
    End Sub

    ''' <summary>
    ''' Unregisters the preview package if one is registered; calling it when nothing is registered
    ''' does nothing.
    ''' </summary>
    Public Sub Cleanup()
        Dim uriPreview As New Uri("pack://preview.xps")
        Dim pkg As Package = PackageStore.GetPackage(uriPreview)
        If pkg IsNot Nothing Then
            PackageStore.RemovePackage(uriPreview)
        End If
    End Sub
#End Region

#Region "Preview Settings"

    ''' <summary>
    ''' All three section headings are set together, with rebuilds held back until the last one is
    ''' set, so the preview is rebuilt once.
    ''' </summary>
    Private Sub ShowSectionHeadings_Checked()
        _previousDoUpdate.Push(_doUpdate)
        _doUpdate = False
        With _displayTicket
            .ShowIngredientsHeading = True
            .ShowDirectionsHeading = True
            .ShowNotesHeading = True
        End With
        _doUpdate = _previousDoUpdate.Pop
        UpdateDocument()
    End Sub

    ''' <summary>
    ''' Same as ShowSectionHeadings_Checked, but turns all three headings off with a single rebuild.
    ''' </summary>
    Private Sub ShowSectionHeadings_Unchecked()
        _previousDoUpdate.Push(_doUpdate)
        _doUpdate = False
        With _displayTicket
            .ShowIngredientsHeading = False
            .ShowDirectionsHeading = False
            .ShowNotesHeading = False
        End With
        _doUpdate = _previousDoUpdate.Pop
        UpdateDocument()
    End Sub

    ''' <summary>
    ''' Each of the remaining show/hide handlers sets one ticket flag and rebuilds right away, since
    ''' only one setting changes.
    ''' </summary>
    Private Sub ShowDescription_Checked()
        _displayTicket.ShowDescription = True
        UpdateDocument()
    End Sub

    Private Sub ShowDescription_Unchecked()
        _displayTicket.ShowDescription = False
        UpdateDocument()
    End Sub

    Private Sub ShowVariations_Checked()
        _displayTicket.ShowVariations = True
        UpdateDocument()
    End Sub

    Private Sub ShowVariations_Unchecked()
        _displayTicket.ShowVariations = False
        UpdateDocument()
    End Sub

    Private Sub ShowNotes_Checked()
        _displayTicket.ShowNotes = True
        UpdateDocument()
    End Sub

    Private Sub ShowNotes_Unchecked()
        _displayTicket.ShowNotes = False
        UpdateDocument()
    End Sub

    Private Sub ShowPhoto_Checked()
        _displayTicket.ShowPhoto = True
        UpdateDocument()
    End Sub

    Private Sub ShowPhoto_Unchecked()
        _displayTicket.ShowPhoto = False
        UpdateDocument()
    End Sub

    Private Sub ShowInformationColumn_Checked()
        _displayTicket.ShowInformationColumn = True
        UpdateDocument()
    End Sub

    Private Sub ShowInformationColumn_Unchecked()
        _displayTicket.ShowInformationColumn = False
        UpdateDocument()
    End Sub


#End Region

End Class
