''' <summary>
''' Carries one replaceable map parameter as plain strings: the template value matched in the map,
''' the runtime value that replaces it, and optional extras; nothing is parsed or validated here, so
''' conversion errors surface only where ExportMap uses the values.
''' </summary>
Public Class ApParam 'parametrele comune pentru layere, imagini, texte
    Private mTemplateValue As String
    Private mRuntimeValue As String
    Private mName As String
    ''' <summary>
    ''' For layers, ExportMap applies a non-empty value as the layer's definition expression filter.
    ''' </summary>
    Private mAdditionalParams As String

    ''' <summary>
    ''' Picture corners kept as text; ExportMap converts them with CDbl, so a non-numeric value
    ''' fails only when the picture is placed.
    ''' </summary>
    Private mXMin As String
    Private mYMin As String
    Private mXMax As String
    Private mYMax As String

    ''' <summary>
    ''' Where clause for selecting layer features; ExportMap makes no selection when it is empty.
    ''' </summary>
    Private mShowSelected As String

    Public Property Name() As String
        Get
            Return (mName)
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property TemplateValue() As String
        Get
            Return (mTemplateValue)
        End Get
        Set(ByVal value As String)
            mTemplateValue = value
        End Set
    End Property

    Public Property RuntimeValue() As String
        Get
            Return (mRuntimeValue)
        End Get
        Set(ByVal value As String)
            mRuntimeValue = value
        End Set
    End Property
    Public Property AdditionalParams() As String
        Get
            Return (mAdditionalParams)
        End Get
        Set(ByVal value As String)
            mAdditionalParams = value
        End Set
    End Property

    Public Property XMin() As String
        Get
            Return (mXMin)
        End Get
        Set(ByVal value As String)
            mXMin = value
        End Set
    End Property

    Public Property YMin() As String
        Get
            Return (mYMin)
        End Get
        Set(ByVal value As String)
            mYMin = value
        End Set
    End Property

    Public Property XMax() As String
        Get
            Return (mXMax)
        End Get
        Set(ByVal value As String)
            mXMax = value
        End Set
    End Property

    Public Property YMax() As String
        Get
            Return (mYMax)
        End Get
        Set(ByVal value As String)
            mYMax = value
        End Set
    End Property
    Public Property ShowSelected() As String
        Get
            Return (mShowSelected)
        End Get
        Set(ByVal value As String)
            mShowSelected = value
        End Set
    End Property

    ''' <summary>
    ''' Only passes the name on to ApConfigBasic.GetFilePath; no field of the instance is used.
    ''' </summary>
    Public Function GetDir(ByVal fileName As String) As String
        Return (ApConfigBasic.GetFilePath(fileName))
    End Function
End Class
