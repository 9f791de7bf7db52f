''' <summary>
''' Plain data holders for one font face, its variation axes and the outcome of a named validation
''' check; they hold values only and carry no logic. FaceInfo starts with non-null defaults, so its
''' strings, arrays and lists can be read or appended to before any value is assigned.
''' </summary>
Public Class FaceInfo
    Public Property Id As Integer
    Public Property Path As String
    Public Property FileName As String
    Public Property FileSize As Long

    ''' <summary>
    ''' Stays -1 until a caller assigns a collection index.
    ''' </summary>
    Public Property CollectionIndex As Integer = -1
    Public Property Installed As Boolean

    Public Property Family As String = ""
    Public Property Style As String = ""
    Public Property FullName As String = ""
    Public Property PsName As String = ""
    Public Property Version As String = ""
    Public Property Copyright As String = ""
    Public Property Designer As String = ""
    Public Property Manufacturer As String = ""
    Public Property License As String = ""
    Public Property LicenseUrl As String = ""

    ''' <summary>
    ''' 400 and 5 are the starting values until a caller assigns others.
    ''' </summary>
    Public Property Weight As Integer = 400
    Public Property Width As Integer = 5
    Public Property Italic As Boolean
    Public Property Bold As Boolean
    Public Property Monospace As Boolean

    Public Property Outline As String = ""
    Public Property UnitsPerEm As Integer
    Public Property NumGlyphs As Integer

    Public Property XHeight As Integer
    Public Property CapHeight As Integer
    Public Property FsType As Integer

    ''' <summary>
    ''' New Integer(9) {} creates ten zero-filled slots, indices 0 to 9.
    ''' </summary>
    Public Property Panose As Integer() = New Integer(9) {}
    Public Property Variable As Boolean
    Public Property Axes As List(Of AxisInfo) = New List(Of AxisInfo)()

    Public Property CharCount As Integer

    ''' <summary>
    ''' New Integer(-1) {} is an empty array of length zero, not Nothing.
    ''' </summary>
    Public Property Ranges As Integer() = New Integer(-1) {}

    Public Property BengaliGsub As List(Of String) = New List(Of String)()
    Public Property BengaliGpos As List(Of String) = New List(Of String)()
    Public Property LayoutScripts As List(Of String) = New List(Of String)()

    Public Property MaxMappedGid As Integer

    Public Property ErrorText As String = ""
End Class

Public Class ValidationCheck
    Public Property Name As String
    Public Property Result As String
    Public Property Detail As String
End Class

Public Class AxisInfo
    Public Property Tag As String
    Public Property Min As Double
    Public Property DefaultValue As Double
    Public Property Max As Double
End Class
