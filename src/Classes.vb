' Declares the option enums and DisplayTicket, a field-only settings object that carries page,
' column, zoom and per-section visibility choices for laying out recipe content on screen or on a
' printed page. It also declares a one-method contract for producing thumbnail image files.
' DisplayTicket has no constructor or logic, so its Booleans start False, its numbers start at
' zero and its enums start at their first member until a caller sets them.
Imports System.Windows
Imports System.Printing
Imports QuabeLix.Database.Settings

#Region "Enums"

''' <summary>
''' Chosen per ticket through DisplayTicket.Mode, so one set of layout settings can drive either
''' screen or printed output.
''' </summary>
Public Enum DisplayMode

    Display

    Print

End Enum

Public Enum UnitDisplay

    AsIs

    Full

    Custom

End Enum

''' <summary>
''' Declared first, None is the default when a DisplayTicket field of this type is never set;
''' CustomWidth goes with PhotographCustomWidth.
''' </summary>
Public Enum PhotographVisibility

    None

    PageWidth

    ColumnWidth

    CustomWidth

End Enum

#End Region

#Region "Other Types"

''' <summary>
''' DisplayTicket tells presenters how much to display and in what formats.
''' </summary>
Public Class DisplayTicket

    Public Style As QuabeLix.Database.Settings.Style

    Public ColorScheme As ColorScheme

    ''' <summary>
    ''' MediaSize comes from System.Printing, so the page dimensions are those of a print-queue
    ''' paper size.
    ''' </summary>
    Public PageSize As MediaSize

    Public PageOrientation As PageOrientation

    ''' <summary>
    ''' A WPF Thickness, so each of the four sides can have its own margin.
    ''' </summary>
    Public PageMargin As Thickness

    Public Mode As DisplayMode ' Display or Print?

    Public DisplayColumnWidth As Double

    Public NumberOfColumns As Integer

    Public ColumnGap As Double

    Public Zoom As Double

    Public ShowName As Boolean

    Public ShowDescriptionHeading As Boolean

    Public ShowDescription As Boolean

    Public ShowIngredientsHeading As Boolean

    Public ShowIngredients As Boolean

    Public ShowDirectionsHeading As Boolean

    Public ShowDirections As Boolean

    Public ShowVariationsHeading As Boolean

    Public ShowVariations As Boolean

    Public ShowNotesHeading As Boolean

    Public ShowNotes As Boolean

    Public ShowCookbook As Boolean

    Public ShowWebsite As Boolean

    Public ShowSource As Boolean

    Public ShowAuthor As Boolean

    Public ShowServings As Boolean

    Public ShowYield As Boolean

    Public ShowPreparationTime As Boolean

    Public ShowCookingTime As Boolean

    Public ShowInactiveTime As Boolean

    Public ShowTotalTime As Boolean

    Public ShowCategoriesCourse As Boolean

    Public ShowCategoriesCuisine As Boolean

    Public ShowCategoriesOccasion As Boolean

    Public ShowCategoriesEquipment As Boolean

    Public ShowCategoriesIngredient As Boolean

    Public ShowCategoriesDietary As Boolean

    Public ShowCategoriesOther As Boolean

    Public PhotographVisibility As PhotographVisibility

    Public PhotographCustomWidth As Double

    Public GroupCategoriesTogether As Boolean

    Public IndentText As Boolean

    Public DescriptionItalic As Boolean

    Public HighlightIngredients As Boolean

    Public IngredientsBold As Boolean

    Public UnitDisplay As UnitDisplay

    Public ShowPhoto As Boolean

    Public ShowExtraPhotos As Boolean

    Public ShowInformationColumn As Boolean

End Class

''' <summary>
''' Implementers read the image at originalFilename and write its thumbnail to thumbnailFilename.
''' </summary>
Public Interface IThumbnailGenerator

    Sub Save(ByVal originalFilename As String, ByVal thumbnailFilename As String)

End Interface

#End Region
