' Three read-only value types carry category data: plain categories with a numeric instance ID and
' a string unique ID, secured categories with admin and object counts, and update category
' instances with a subscription flag. Each value is fixed by its constructor and exposed only
' through read-only properties. The first two types implement IComparable so that lists of them
' sort by name, and their ToString returns that name for display. The update instance type has no
' ordering, and its ToString gives a one-line summary of all its fields.
Imports PelbeFen.Enums

Public Structure SmsCategory

    Implements IComparable(Of SmsCategory)

    Public Enum CategoryType
        AppCategories
        CatalogCategories
    End Enum

    Private _InstanceID As Integer
    Private _Name As String
    Private _UniqueID As String

    Public Sub New(name As String, instanceID As Integer, uniqueID As String)
        _Name = name
        _InstanceID = instanceID
        _UniqueID = uniqueID
    End Sub

    Public ReadOnly Property InstanceID() As Integer
        Get
            Return _InstanceID
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _Name
    End Function

    ''' <summary>
    ''' Orders by Name alone, with the culture-sensitive String.CompareTo, so two categories with
    ''' the same name and different IDs compare equal. Name must be set, because a default
    ''' SmsCategory has Name Nothing and this call would then throw. For example, "Apps" against
    ''' "Drivers" returns a negative number.
    ''' </summary>
    Public Function CompareTo(other As SmsCategory) As Integer Implements IComparable(Of SmsCategory).CompareTo
        Return Name.CompareTo(other.Name)
    End Function

    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            Return _UniqueID
        End Get
    End Property
End Structure

Public Structure SmsSecuredCategory

    Implements IComparable(Of SmsSecuredCategory)

    Private _CategoryDescription As String
    Private _CategoryId As String
    Private _CategoryName As String
    Private _NumberOfAdmins As Integer
    Private _NumberOfObjects As Integer

    ''' <summary>
    ''' This overload leaves both counts at zero, so NumberOfAdmins and NumberOfObjects read 0 until
    ''' a value is built with the five-argument constructor.
    ''' </summary>
    Public Sub New(id As String, name As String, description As String)
        _CategoryId = id
        _CategoryName = name
        _CategoryDescription = description
        _NumberOfAdmins = 0
        _NumberOfObjects = 0
    End Sub

    Public Sub New(id As String, name As String, description As String, numberOfAdmins As Integer, numberOfObject As Integer)
        _CategoryId = id
        _CategoryName = name
        _CategoryDescription = description
        _NumberOfAdmins = numberOfAdmins
        _NumberOfObjects = numberOfObject
    End Sub

    Public ReadOnly Property CategoryDescription() As String
        Get
            Return _CategoryDescription
        End Get
    End Property

    Public ReadOnly Property CategoryId() As String
        Get
            Return _CategoryId
        End Get
    End Property

    Public ReadOnly Property CategoryName() As String
        Get
            Return _CategoryName
        End Get
    End Property

    Public ReadOnly Property NumberOfAdmins() As Integer
        Get
            Return _NumberOfAdmins
        End Get
    End Property

    Public ReadOnly Property NumberOfObjects() As Integer
        Get
            Return _NumberOfObjects
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return _CategoryName
    End Function

    ''' <summary>
    ''' Compares by CategoryName first and falls back to CategoryId only on a tie, which gives equal
    ''' names a stable order. For example, two categories named "Finance" with IDs "A1" and "B2"
    ''' return a negative number, so "A1" sorts first.
    ''' </summary>
    Public Function CompareTo(other As SmsSecuredCategory) As Integer Implements IComparable(Of SmsSecuredCategory).CompareTo
        Dim result As Integer = CategoryName.CompareTo(other.CategoryName)
        Return If(result <> 0, result, CategoryId.CompareTo(other.CategoryId))
    End Function
End Structure

Public Structure SMSUpdateCategoryInstance
    Private _CategoryInstanceID As Integer
    Private _CategoryInstance_UniqueID As String
    Private _CategoryTypeName As SmsCategoryTypeName
    Private _IsSubscribed As Boolean
    Private _LocalizedCategoryInstanceName As String

    ''' <summary>
    ''' The parameters do not follow field order: the third argument becomes
    ''' LocalizedCategoryInstanceName, the fourth the type, and enabled is stored as IsSubscribed.
    ''' </summary>
    Public Sub New(id As Integer, uniqueId As String, name As String, type As SmsCategoryTypeName, enabled As Boolean)
        _CategoryInstanceID = id
        _CategoryInstance_UniqueID = uniqueId
        _CategoryTypeName = type
        _LocalizedCategoryInstanceName = name
        _IsSubscribed = enabled
    End Sub

    Public ReadOnly Property CategoryInstanceID() As Integer
        Get
            Return _CategoryInstanceID
        End Get
    End Property

    Public ReadOnly Property CategoryInstance_UniqueID() As String
        Get
            Return _CategoryInstance_UniqueID
        End Get
    End Property

    Public ReadOnly Property CategoryTypeName() As SmsCategoryTypeName
        Get
            Return _CategoryTypeName
        End Get
    End Property

    Public ReadOnly Property IsSubscribed() As Boolean
        Get
            Return _IsSubscribed
        End Get
    End Property

    Public ReadOnly Property LocalizedCategoryInstanceName() As String
        Get
            Return _LocalizedCategoryInstanceName
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Produces text such as "[ID: 5] [Name: Windows] [Type: <enum name>] [IsSubscribed:
        ' True]"; the type is shown through the enum's own ToString.
        Return String.Format("[ID: {0}] [Name: {1}] [Type: {2}] [IsSubscribed: {3}]", CategoryInstanceID, LocalizedCategoryInstanceName, CategoryTypeName, IsSubscribed)
    End Function
End Structure
