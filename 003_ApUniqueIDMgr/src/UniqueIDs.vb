' Keeps UniqueID objects in a Hashtable and moves the whole set to and from XML by reflection.
' Saving writes one element named after the runtime type, turns readable public properties and
' fields into attributes, then has each stored object append its own child element through its
' public ToXMLNode. Loading selects the element of that same name, sets writable members from its
' attributes, creates one object per child element from the element name, and calls that object's
' LoadXMLNode before adding it under a TagName, FieldName or type-name key. The lookup, listing
' and Supported methods scan the stored values case-insensitively and expect each one to be a
' UniqueID.
Option Explicit On 

Imports ESRI.ArcGIS.Geodatabase
Imports System.Xml
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System

''' <summary>
''' Because Hashtable is serializable, the attribute lets the table and its entries be serialized;
''' ComClass exposes the class to COM under the three GUID constants below.
''' </summary>
<Serializable()> _
<ComClass(UniqueIDs.ClassId, UniqueIDs.InterfaceId, UniqueIDs.EventsId)> _
Public Class UniqueIDs
    Inherits Hashtable

    Public Const ClassId As String = "b0032d88-0b34-4e66-aa91-667051acd428"
    Public Const InterfaceId As String = "e9f4792f-8040-47de-91d0-f91f66e64b0c"
    Public Const EventsId As String = "ade78a9e-afe0-41bb-b349-269272245d6f"
    ''' <summary>
    ''' Reflection looks these names up on stored objects: the first two are the per-object load and
    ''' save methods, and for the hashtable key _TagName is tried before _Name.
    ''' </summary>
    Private Const _LoadXMLNode As String = "LoadXMLNode"
    Private Const _ToXMLNode As String = "ToXMLNode"
    Private Const _Name As String = "FieldName"
    Private Const _TagName As String = "TagName"


    ''' <summary>
    ''' Serializes into a fresh document, so the string holds only this table's element and its
    ''' children.
    ''' </summary>
    Public Function ToXMLString() As String
        Dim pXMLDoc As New Xml.XmlDocument
        pXMLDoc = ToXMLDoc(pXMLDoc)
        Return pXMLDoc.OuterXml
    End Function

    ''' <summary>
    ''' A Nothing argument gets a new document. Exceptions are swallowed, so a failure while stored
    ''' objects write themselves returns the document partly filled rather than failing the call.
    ''' One such exception is the one XmlDocument raises when it already has a root element.
    ''' </summary>
    Public Function ToXMLDoc(Optional ByVal pDoc As XmlDocument = Nothing) As XmlDocument
        Dim t0 As Long
        t0 = DateTime.Now.Ticks
        Try
            If pDoc Is Nothing Then pDoc = New XmlDocument
            If Not pDoc Is Nothing Then Me.ToXMLNode(pDoc, Nothing)
        Catch ex As Exception

        End Try
        Return pDoc
    End Function

    ''' <summary>
    ''' The element name comes from GetType.Name, the same name LoadXMLDoc selects, so a saved table
    ''' reads back into the same type. With pNodeParent Nothing the element becomes the document
    ''' root.
    ''' </summary>
    Public Function ToXMLNode(ByVal pDoc As XmlDocument, ByVal pNodeParent As XmlNode) As XmlNode
        Dim t0 As Long
        t0 = DateTime.Now.Ticks
        Dim pNode As XmlNode = Nothing
        If pDoc Is Nothing Then pDoc = New XmlDocument

        Dim pMbrInfoAry() As System.Reflection.MemberInfo
        Dim pMType As System.Reflection.MemberTypes
        Dim pMInfo As System.Reflection.MemberInfo
        Dim pPInfo As System.Reflection.PropertyInfo
        Dim pFInfo As System.Reflection.FieldInfo
        Dim sMbrName As String
        Dim sVal As String = ""
        Dim vVal As Object = Nothing
        Dim pAttrNode As XmlAttribute
        Dim pElemNode As XmlElement

        If Not pDoc Is Nothing Then
            sMbrName = Me.GetType.Name
            pElemNode = pDoc.CreateElement(sMbrName)
            pNode = pElemNode

            pMbrInfoAry = Me.GetType.GetMembers()
            Dim pType As System.Type = Me.GetType
            For Each pMInfo In pMbrInfoAry
                sMbrName = pMInfo.Name
                pMType = pMInfo.MemberType

                If pMInfo.MemberType = System.Reflection.MemberTypes.Property Or pMInfo.MemberType = System.Reflection.MemberTypes.Field Then

                    Try
                        ' An indexed property such as the Hashtable's Item throws when it is read
                        ' without an index; the inner catch skips it, as it does any member whose
                        ' read fails.
                        If pMInfo.MemberType = System.Reflection.MemberTypes.Property Then
                            pPInfo = Me.GetType.GetProperty(sMbrName)
                            vVal = pPInfo.GetValue(Me, Nothing)
                        ElseIf pMInfo.MemberType = System.Reflection.MemberTypes.Field Then
                            pFInfo = Me.GetType.GetField(sMbrName)
                            vVal = pFInfo.GetValue(Me)
                        End If
                        ' Only when IsTypeObject returns False is the text it leaves in sVal
                        ' written as an attribute named after the member.
                        If ApConfigBasic.IsTypeObject(vVal, sVal) = False Then
                            pAttrNode = pDoc.CreateAttribute(sMbrName)
                            pAttrNode.Value = sVal
                            pElemNode.Attributes.Append(pAttrNode)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pElemNode)
            Else
                pDoc.AppendChild(pElemNode)
            End If
            'Save each UniqueID
            Dim obj As Object
            ' A two-slot argument array matching a ToXMLNode(document, parent) signature, reused
            ' for every stored object.
            Dim aryLoadProps(1) As Object
            Dim minf As MethodInfo
            For Each obj In Values
                ' Values with no public ToXMLNode are left out of the XML, so a later load cannot
                ' restore them.
                minf = obj.GetType.GetMethod(_ToXMLNode)
                If Not minf Is Nothing Then
                    aryLoadProps(0) = pDoc
                    aryLoadProps(1) = pElemNode
                    minf.Invoke(obj, BindingFlags.Instance, Nothing, aryLoadProps, Nothing)
                End If
            Next obj
        End If

        Return pNode
    End Function

    ''' <summary>
    ''' First sets writable properties, or public fields, from the attributes. Then it creates,
    ''' loads and adds one object per child element. It returns True even when every attribute and
    ''' child fails, and False when a Nothing node or other error ends in the outer catch.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As XmlNode) As Boolean
        Dim bRet As Boolean = True

        Try
            Dim pTypeThis As System.Type
            pTypeThis = Me.GetType
            Dim pAttrib As XmlAttribute
            Dim aryArgs(0) As String
            For Each pAttrib In pNode.Attributes
                Try
                    ' Attribute names are matched to public property names case-sensitively; a
                    ' name with no matching property falls through to the field branch.
                    Dim pPInfo As PropertyInfo = Me.GetType.GetProperty(pAttrib.Name)
                    aryArgs(0) = pAttrib.Value
                    If Not pPInfo Is Nothing Then
                        ' Read-only properties, such as the Hashtable's Count, are skipped.
                        If pPInfo.CanWrite = False Then Continue For
                        'Set the property value
                        Try
                            ' The branch is chosen by the short type name. For an Int32 property
                            ' and the value "3", CInt gives 3 and that is stored; "abc" makes CInt
                            ' throw, and that attribute is skipped. Types not listed are left
                            ' unset.
                            Select Case pPInfo.PropertyType.Name
                                ' A member typed Object receives the raw attribute string through
                                ' InvokeMember.
                                Case "Object"
                                    pTypeThis.InvokeMember(pAttrib.Name, _
                                                           BindingFlags.Default Or BindingFlags.SetProperty, _
                                                           Nothing, Me, aryArgs)
                                Case "String"
                                    pPInfo.SetValue(Me,  pAttrib.Value, Nothing)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pPInfo.SetValue(Me,  CInt(pAttrib.Value), Nothing)
                                Case "Single"
                                    pPInfo.SetValue(Me,  CSng(pAttrib.Value), Nothing)
                                Case "Double", "Decimal"
                                    pPInfo.SetValue(Me,  CDbl(pAttrib.Value), Nothing)
                                Case "String"
                                    pPInfo.SetValue(Me,  pAttrib.Value, Nothing)
                                Case "DateTime"
                                    pPInfo.SetValue(Me,  CDate(pAttrib.Value), Nothing)
                                Case "Boolean"
                                    pPInfo.SetValue(Me,  CBool(pAttrib.Value), Nothing)
                                Case Else
                            End Select
                        Catch ex As Exception

                        End Try
                    Else
                        'Just try the field - some classes don't use properties for members
                        Dim pFInfo As FieldInfo = Me.GetType.GetField(pAttrib.Name)
                        If Not pFInfo Is Nothing Then
                            Try
                                ' Applies the same conversions as the property branch to a public
                                ' field of that name.
                                Select Case pFInfo.FieldType.Name
                                    Case "Object"
                                        pTypeThis.InvokeMember(pAttrib.Name, _
                                                     BindingFlags.Default Or BindingFlags.SetField, _
                                                     Nothing, Me, aryArgs)
                                    Case "String"
                                        pFInfo.SetValue(Me,  pAttrib.Value)
                                    Case "Int32", "Int16", "Integer", "Int64"
                                        pFInfo.SetValue(Me,  CInt(pAttrib.Value))
                                    Case "Single"
                                        pFInfo.SetValue(Me,  CSng(pAttrib.Value))
                                    Case "Double", "Decimal"
                                        pFInfo.SetValue(Me,  CDbl(pAttrib.Value))
                                    Case "String"
                                        pFInfo.SetValue(Me,  pAttrib.Value)
                                    Case "DateTime"
                                        pFInfo.SetValue(Me,  CDate(pAttrib.Value))
                                    Case "Boolean"
                                        pFInfo.SetValue(Me,  CBool(pAttrib.Value))
                                    Case Else
                                End Select

                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next pAttrib

            Dim pCNode As XmlNode
            Dim pObj As Object
            Dim aryLoadProps(0) As Object
            Dim minf As MethodInfo
            ' ChildNodes also yields text and comment nodes. Names such as "#text" resolve to no
            ' type, so both creation attempts throw and the node is skipped.
            For Each pCNode In pNode.ChildNodes
                Try
                    ' A bare element name usually does not resolve, and CreateInstance then
                    ' throws. The retry prefixes the assembly base name: for an assembly file
                    ' X.Y.dll and element UniqueID it looks up "X.UniqueID". If the retry also
                    ' fails, that child is skipped.
                    pObj = Activator.CreateInstance(System.Type.GetType(pCNode.Name))
                Catch ex As Exception
                    Try
                        pObj = Activator.CreateInstance(System.Type.GetType(Me.getAppNameBase & "." & pCNode.Name))
                    Catch ex2 As Exception
                        pObj = Nothing
                    End Try
                End Try
                Try
                    If Not pObj Is Nothing Then
                        ' A child must expose a public LoadXMLNode that takes the node; a child
                        ' without one is created but neither loaded nor added.
                        minf = pObj.GetType.GetMethod(_LoadXMLNode)
                        If Not minf Is Nothing Then
                            aryLoadProps(0) = pCNode
                            minf.Invoke(pObj, BindingFlags.Instance, Nothing, aryLoadProps, Nothing)
                            'Add to the hashtable
                            Dim pP As PropertyInfo = pObj.GetType.GetProperty(_TagName)
                            ' When a TagName property exists, FieldName is never tried, even if
                            ' TagName is empty. For example, a UniqueID child with TagName "" gets
                            ' the key "UniqueID", while a child with no TagName property and
                            ' FieldName "HYDROID" gets the key "HYDROID".
                            If pP Is Nothing Then pP = pObj.GetType.GetProperty(_Name)
                            Dim sKey As String = ""
                            ' A Nothing value leaves sKey Nothing, which VB compares equal to "",
                            ' so the type-name fallback covers it too.
                            If Not pP Is Nothing Then sKey = pP.GetValue(pObj, Nothing)
                            If sKey = "" Then sKey = pObj.GetType.Name
                            ' Existing entries are not cleared first. Add throws on a key that is
                            ' already present, and the catch drops that child, so the first entry
                            ' loaded under a key wins.
                            Me.Add(sKey, pObj)
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next pCNode
        Catch ex As Exception
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Selects, from the document node, a root element named after this type. Any other root name
    ''' yields Nothing, which LoadXMLNode turns into False; a Nothing document throws here uncaught.
    ''' </summary>
    Public Function LoadXMLDoc(ByVal pDoc As XmlDocument) As Boolean
        Dim sMbrName As String = Me.GetType.Name
        Dim pNode As XmlNode
        'The call specifies that we know the node we want to start with
        pNode = pDoc.SelectSingleNode(sMbrName)
        Return Me.LoadXMLNode(pNode)
    End Function

    ''' <summary>
    ''' Unlike LoadXMLString, a missing file or malformed XML throws out of Load instead of
    ''' returning False.
    ''' </summary>
    Public Function LoadXMLFile(ByVal FileName As String) As Boolean
        Dim pXMLDoc As New Xml.XmlDocument
        pXMLDoc.Load(FileName)
        Return Me.LoadXMLDoc(pXMLDoc)
    End Function

    Public Function LoadXMLString(ByVal strXML As String) As Boolean
        Try
            Dim pXMLDoc As New Xml.XmlDocument
            pXMLDoc.LoadXml(strXML)
            Return Me.LoadXMLDoc(pXMLDoc)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Hashtable deserialization calls this constructor to rebuild the entries, so a serialized
    ''' UniqueIDs needs it to be read back.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Takes the text after the last directory separator in the location of the assembly holding
    ''' this code, not of the host process, keeping the extension; for example a path ending in
    ''' "Lib.Core.dll" gives "Lib.Core.dll". With no separator, InStrRev gives 0 and the whole
    ''' location is returned.
    ''' </summary>
    Public Function getAppName() As String
        Dim sNm As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        sNm = Microsoft.VisualBasic.Right(sNm, Len(sNm) - InStrRev(sNm, IO.Path.DirectorySeparatorChar))
        Return sNm
    End Function

    ''' <summary>
    ''' Cuts the name at its first dot, so "Lib.Core.dll" becomes "Lib". LoadXMLNode uses this as a
    ''' prefix when a child's bare element name does not resolve. A name that starts with a dot or
    ''' has no dot is returned whole.
    ''' </summary>
    Public Function getAppNameBase() As String
        Dim sApp As String = getAppName()
        Try
            If sApp.IndexOf(".") > 0 Then
                sApp = sApp.Substring(0, sApp.IndexOf("."))
            End If
        Catch ex As Exception

        End Try
        Return sApp
    End Function

    ''' <summary>
    '''   Returns the first UniqueID object whose FieldName matches sFieldName (case-insensitive), or Nothing if none matches.
    ''' </summary>
    ''' <param name="sFieldName">The field name to look up.</param>
    Public Function GetUniqueIDByFieldName(ByVal sFieldName As String) As UniqueID
        Dim pUniqueID As UniqueID = Nothing
        Dim sKey As String
        Try
            ' The query is trimmed and upper-cased, but stored names are only upper-cased, so "
            ' hydroid " matches a stored "HydroID" while a stored " HydroID" never matches. When
            ' nothing matches, the loop ends and the default Nothing is returned.
            sFieldName = sFieldName.Trim.ToUpper
            ' Hashtable key order is unspecified, so when field names repeat, which entry is
            ' returned can vary.
            For Each sKey In Me.Keys
                'Return the first one that whose field name matches the query name
                pUniqueID = Me.Item(sKey)
                If Microsoft.VisualBasic.UCase(pUniqueID.FieldName) = sFieldName Then
                    Return pUniqueID
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses the same scan as GetUniqueIDByFieldName but compares Name, with the same trimming,
    ''' ordering and Nothing results.
    ''' </summary>
    Public Function GetUniqueIDByName(ByVal sName As String) As UniqueID
        Dim pUniqueID As UniqueID = Nothing
        Dim sKey As String
        Try
            sName = sName.Trim.ToUpper
            For Each sKey In Me.Keys
                'Return the first one that whose Name name matches the query name
                pUniqueID = Me.Item(sKey)
                If Microsoft.VisualBasic.UCase(pUniqueID.Name) = sName Then
                    Return pUniqueID
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Uses the same scan again, comparing IDName.
    ''' </summary>
    Public Function GetUniqueIDByIDName(ByVal sIDName As String) As UniqueID
        Dim pUniqueID As UniqueID = Nothing
        Dim sKey As String
        Try
            sIDName = sIDName.Trim.ToUpper
            For Each sKey In Me.Keys
                'Return the first one that whose IDName name matches the query name
                pUniqueID = Me.Item(sKey)
                If Microsoft.VisualBasic.UCase(pUniqueID.IDName) = sIDName Then
                    Return pUniqueID
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetCount() As Integer
        Return MyBase.Count()
    End Function

    Public Function GetNames() As String()
        ' The array is sized to Count. Values that aren't UniqueID are skipped without advancing
        ' iCount, so their slots stay Nothing at the end: three entries with one non-UniqueID give
        ' a length-3 array whose last item is Nothing. An empty table gives upper bound -1, which
        ' is a zero-length array.
        Dim sNames(GetCount() - 1) As String
        Dim sKey As String
        Dim iCount As Integer = 0
        Try
            For Each kvp As DictionaryEntry In Me
                Try
                    Dim pObj As Object
                    pObj = kvp.Value
                    Dim pUID As UniqueID = CType(pObj, UniqueID)
                    sNames(iCount) = pUID.Name
                    iCount += 1
                Catch ex As Exception

                End Try
            Next kvp
        Catch ex As Exception

        End Try
        Return sNames
    End Function

    Public Function GetFieldNames() As String()
        ' Uses the same layout as GetNames in the same hashtable order, so the two arrays line up
        ' by index while the table is unchanged.
        Dim sNames(GetCount() - 1) As String
        Dim sKey As String
        Dim iCount As Integer = 0
        Try
            For Each kvp As DictionaryEntry In Me
                Try
                    Dim pObj As Object
                    pObj = kvp.Value
                    Dim pUID As UniqueID = CType(pObj, UniqueID)
                    sNames(iCount) = pUID.FieldName
                    iCount += 1
                Catch ex As Exception

                End Try
            Next kvp
        Catch ex As Exception

        End Try
        Return sNames
    End Function
    Public Function GetIDNames() As String()
        ' Uses the same layout, filled from IDName.
        Dim sNames(GetCount() - 1) As String
        Dim sKey As String
        Dim iCount As Integer = 0
        Try
            For Each kvp As DictionaryEntry In Me
                Try
                    Dim pObj As Object
                    pObj = kvp.Value
                    Dim pUID As UniqueID = CType(pObj, UniqueID)
                    sNames(iCount) = pUID.IDName
                    iCount += 1
                Catch ex As Exception

                End Try
            Next kvp
        Catch ex As Exception

        End Try
        Return sNames
    End Function
    ''' <summary>
    ''' Compares upper-cased text without trimming, unlike GetUniqueIDByIDName. A Nothing argument,
    ''' a non-UniqueID value, or an entry whose IDName is Nothing throws into the catch and gives
    ''' False, even when a later entry would have matched.
    ''' </summary>
    Public Function IDNameSupported(ByVal IDName As String) As Boolean
        IDNameSupported = False
        Try
            IDName = IDName.ToUpper
            Dim pUID As UniqueID
            For Each pUID In Me.Values
                If pUID.IDName.ToUpper = IDName Then Return True
            Next pUID
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same test and catch behaviour to Name.
    ''' </summary>
    Public Function NameSupported(ByVal Name As String) As Boolean
        NameSupported = False
        Try
            Name = Name.ToUpper
            Dim pUID As UniqueID
            For Each pUID In Me.Values
                If pUID.Name.ToUpper = Name Then Return True
            Next pUID
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same test and catch behaviour to FieldName.
    ''' </summary>
    Public Function FieldNameSupported(ByVal FieldName As String) As Boolean
        FieldNameSupported = False
        Try
            FieldName = FieldName.ToUpper
            Dim pUID As UniqueID
            For Each pUID In Me.Values
                If pUID.FieldName.ToUpper = FieldName Then Return True
            Next pUID
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
