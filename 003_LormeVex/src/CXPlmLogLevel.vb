#Region " *** Information ***"
' Version:		0.(Klopstock).840
' Last change:	Monday, January 18, 2016
' Name:			CXPlmLogLevel.vb
' Module:		FenraTraLog
' DLL:			LormeVex.dll
' Assembly:		LormeVex
' Type:			Xplane Logging
' Lib. dep.:	
' Purpose:		LormeVex.dll - class to define a loggng level of CXPlmLog 
#End Region

Imports log4net

''' <summary>
''' FenraTraLog's Level (or loglevel)
''' * Is representing a log4net.Core.Level
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CXPlmLogLevel : Implements IComparable

#Region " *** Privates ***"
    Private _intLevel As Integer
    Private _name As String
#End Region        ' Privates

#Region " *** Constructor ***"

    ''' <summary>
    ''' Created within this assembly. CXPlmLogLevels makes one per log4net level, copying its
    ''' Value and Name.
    ''' </summary>
    Friend Sub New(ByVal imLevel As Integer, ByVal imName As String)
        _intLevel = imLevel
        _name = imName
    End Sub
#End Region    ' Constructor

#Region " *** Public Properties ***"

    ''' <summary>
    ''' The level's name, collected from CXPlmLogLevels 
    ''' </summary>
    ''' <remarks>
    ''' Some valid names are:
    '''  * Off, Warn, Info, Error, Notice, Debug, DebugFiner, DebugFinest, ...
    '''  
    ''' Development note:
    '''  * Named as log4net.core.level.name
    ''' </remarks>
    Public ReadOnly Property Name() As String
        Get
            If Not _name Is Nothing Then
                Return _name
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The level's integet level value, used for comparisions or in xml
    ''' </summary>
    ''' <remarks>
    ''' Development note:
    '''  * Named as log4net.core.level.value
    ''' </remarks>
    Friend ReadOnly Property Value() As Integer
        Get
            Return _intLevel
        End Get
    End Property

#End Region     ' Public Properties

#Region " *** Public Methods ***"

    ''' <summary>
    ''' Compares this level object with another level object.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns>
    ''' An integer indicating if this level object is greater [positive], 
    ''' equal [0] or less [negative] than obj. 
    ''' </returns>
    ''' <remarks>
    ''' Development note:
    '''  * Named as method in class log4net.core.level.compareTo
    ''' </remarks>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        Dim iLevel As CXPlmLogLevel

        Try
            ' A Nothing obj passes this cast and raises NullReferenceException at the
            ' comparison below, not ArgumentException.
            iLevel = CType(obj, CXPlmLogLevel)
        Catch ex As Exception
            ' Wraps the failed cast so that callers receive ArgumentException, as IComparable
            ' specifies for an argument of the wrong type.
            Throw New ArgumentException("obj is not the same type as this instance (CXPlmLogLevel.CompareTo)", ex)
        End Try

        ' Ordering is by Value alone, and a higher Value is more severe. For example, Warn
        ' compares greater than Info.
        If iLevel.Value < _intLevel Then
            Return 1
        ElseIf iLevel.Value > _intLevel Then
            Return -1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Overrides 
    ''' ToString
    ''' </summary>
    ''' <returns>a Level string for a log4Net Level-object</returns>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Overrides Equals
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Equality is by Value, matching CompareTo. An obj that is not a level, or
        ' Nothing, returns False.
        If Not TypeOf obj Is CXPlmLogLevel Then
            Return False
        End If
        If Me.CompareTo(obj) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region     ' Public Methods

End Class
