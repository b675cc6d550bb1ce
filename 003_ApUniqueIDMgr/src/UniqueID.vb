' Holds the settings of one unique ID and copies them to and from XML by reflection. The settings
' are a field name and index, an ID name, a display name, an ID manager, and database connection
' and factory strings. ToXMLNode writes an element named after the runtime type: simple public
' property or field values become attributes, and object values may append their own child
' elements through their own ToXMLNode. LoadXMLNode reverses this by converting each attribute by
' the target member's type name and assigning it. It then creates each child element by type name,
' loads it through its own LoadXMLNode, and stores it in the property of this object named by the
' child's Name. Errors are swallowed per member in both directions, so a partial copy can still
' report success.
Imports System.Xml
Imports System.Data
Imports System.Reflection

<Serializable()> _
<ComClass(UniqueID.ClassId, UniqueID.InterfaceId, UniqueID.EventsId)> _
Public Class UniqueID

    Const _LoadXMLNode As String = "LoadXMLNode"
    Const _Name As String = "Name"
    Const _ToXMLNode As String = "ToXMLNode"

    ''' <summary>
    ''' mIDName and mName start as Nothing, which VB compares equal to "", so the IDName and Name
    ''' getters fill them on first read.
    ''' </summary>
    Private mIDName, mIDMgr, mName As String
  
    ''' <summary>
    ''' Stays -1 until assigned; LoadXMLNode sets it from a FieldIndex attribute through CInt.
    ''' </summary>
    Private mFieldIndex As Integer = -1
    Private mFieldName As String

    Private mDbConn As String = ""
    Private mDBFactory As String = ""
   
    Public Property DBConn() As String
        Get
            Return mDbConn
        End Get
        Set(ByVal Value As String)
            mDbConn = Value
        End Set
    End Property
    Public Property DBFactory() As String
        Get
            Return mDBFactory
        End Get
        Set(ByVal Value As String)
            mDBFactory = Value
        End Set
    End Property

    Public Property FieldIndex() As Integer
        Get
            Return mFieldIndex
        End Get
        Set(ByVal Value As Integer)
            mFieldIndex = Value
        End Set
    End Property
    Public Property FieldName() As String
        Get
            Return mFieldName
        End Get
        Set(ByVal Value As String)
            mFieldName = Value
        End Set
    End Property
    Public Property IDMgr() As String
        Get
            Return mIDMgr
        End Get
        Set(ByVal Value As String)
            mIDMgr = Value
        End Set
    End Property

    ''' <summary>
    ''' The fallback is cached: with FieldName "CUST_ID" and no IDName set, the first read stores
    ''' and returns "CUST_ID", and a later change to FieldName leaves IDName as "CUST_ID". Reading
    ''' IDName before Name therefore also makes Name resolve to the field name.
    ''' </summary>
    Public Property IDName() As String
        Get
            If mIDName = "" Then
                mIDName = FieldName
            End If
            Return mIDName
        End Get
        Set(ByVal Value As String)
            mIDName = Value
        End Set
    End Property
    ''' <summary>
    ''' An unset Name takes mIDName, so an unset IDName reads as empty here rather than falling
    ''' back to FieldName.
    ''' </summary>
    Public Property Name() As String
        Get
            If mName = "" Then
                mName = mIDName
            End If
            Return mName
        End Get
        Set(ByVal Value As String)
            mName = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the new element, already appended under pNodeParent or as the document root when
    ''' pNodeParent is Nothing. Returns Nothing if creating or appending fails, for example when
    ''' pXMLDoc already has a root element and no parent is given.
    ''' </summary>
    Public Function ToXMLNode(ByRef pXMLDoc As System.Xml.XmlDocument, ByVal pNodeParent As System.Xml.XmlNode) As System.Xml.XmlNode
        Dim pNode As System.Xml.XmlNode
        Dim bIsObject As Boolean
        Dim sValue As String = ""
        Dim oValue As Object = Nothing
        Try
            Dim pAttr As System.Xml.XmlAttribute
            Dim pElemF As System.Xml.XmlElement

            ' Uses the runtime type name, so a derived class writes its own element name, which
            ' LoadXMLNode later resolves with Type.GetType.
            pElemF = pXMLDoc.CreateElement(Me.GetType.Name)

            Try
                'when write an object, it should implement "ToXMLNode" and "LoadXMLNode" function
                'add "Name" property to its self
                Dim pMCol() As System.Reflection.MemberInfo
                Dim pFld As Reflection.MemberInfo
                Dim t As System.Type
                ' GetMembers with no flags returns only public members, so the private backing
                ' fields and private constants are left out, while the public ClassId, InterfaceId
                ' and EventsId constants come back as fields.
                pMCol = Me.GetType.GetMembers
                t = Me.GetType
                Dim xName As String, xType As MemberTypes

                For Each pFld In pMCol
                    xName = pFld.Name
                    xType = pFld.MemberType
                    If pFld.MemberType = MemberTypes.Property Or pFld.MemberType = MemberTypes.Field Then
                        Try
                            Dim pInfo As System.Reflection.PropertyInfo
                            Dim fInfo As System.Reflection.FieldInfo
                            If pFld.MemberType = System.Reflection.MemberTypes.Property Then
                                pInfo = Me.GetType.GetProperty(xName)
                                oValue = pInfo.GetValue(Me, Nothing)
                            ElseIf pFld.MemberType = MemberTypes.Field Then
                                fInfo = Me.GetType.GetField(xName)
                                oValue = fInfo.GetValue(Me)
                            End If

                            ' The result chooses the branch: False writes sValue as an attribute
                            ' named after the member, True treats the value as an object that may
                            ' write its own child element.
                            bIsObject = ApConfigBasic.IsTypeObject(oValue, sValue)

                            If bIsObject = False Then
                                pAttr = pXMLDoc.CreateAttribute(xName)
                                pAttr.Value = sValue
                                pElemF.Attributes.Append(pAttr)
                            Else
                                If Not oValue Is Nothing Then
                                    Dim pParams() As Object
                                    ReDim pParams(1)
                                    Dim pNodeChild As System.Xml.XmlNode

                                    'Call object type's ToXMLNode function to get XML node
                                    pNodeChild = pElemF

                                    Dim m As System.Reflection.MethodInfo
                                    m = oValue.GetType.GetMethod(_ToXMLNode)
                                    If Not m Is Nothing Then
                                        pParams(0) = pXMLDoc
                                        pParams(1) = pNodeChild
                                        ' The child's return value is not used, and a value whose
                                        ' type has no public ToXMLNode is simply left out of the
                                        ' XML.
                                        m.Invoke(oValue, BindingFlags.Instance, Nothing, pParams, Nothing)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            'skip this property if error occured
                        End Try

                    End If
                Next
            Catch ex As Exception

            End Try

            ' The element is appended even if the member loop stopped part-way, so the output may
            ' hold only some members.
            pNode = pElemF
            If Not pNodeParent Is Nothing Then
                pNodeParent.AppendChild(pNode)
            Else
                pXMLDoc.AppendChild(pNode)
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return pNode
    End Function
    ''' <summary>
    ''' Returns True once all attributes and children have been walked, even if some could not be
    ''' applied. Returns False only when an error escapes the inner handlers, such as pNode being
    ''' Nothing or an exception thrown from a child's LoadXMLNode.
    ''' </summary>
    Public Function LoadXMLNode(ByVal pNode As System.Xml.XmlNode) As Boolean
        Try
            Dim t As System.Type
            t = Me.GetType
            ' One shared single-slot argument array, refilled before each InvokeMember or Invoke
            ' call that uses it.
            Dim pParams(0) As Object
            Dim i() As Integer
            ReDim i(0)

            'Load attributes
            Dim pAttr As System.Xml.XmlAttribute
            For Each pAttr In pNode.Attributes
                Try
                    Dim pPInfo As System.Reflection.PropertyInfo
                    Dim pFInfo As System.Reflection.FieldInfo
                    ' Attribute names must match a public property or field exactly; an attribute
                    ' matching neither is ignored.
                    pPInfo = Me.GetType.GetProperty(pAttr.Name)
                    pParams(0) = pAttr.Value

                    If Not pPInfo Is Nothing Then 'use property
                        ' A read-only property is skipped and does not fall back to a field of the
                        ' same name.
                        If pPInfo.CanWrite = True Then
                            ' Dispatch is on the short type name, so a type not listed here, such
                            ' as an enum, is left unchanged. A value that fails conversion, such
                            ' as "abc" for an Int32, throws into the catch below, and only that
                            ' attribute is skipped; FieldIndex="3" becomes 3.
                            Select Case pPInfo.PropertyType.Name
                                Case "Object"
                                    t.InvokeMember(pAttr.Name, BindingFlags.SetProperty, Nothing, Me, pParams)
                                Case "String"
                                    pPInfo.SetValue(Me, pAttr.Value, Nothing)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pPInfo.SetValue(Me, CInt(pAttr.Value), Nothing)
                                Case "Single"
                                    pPInfo.SetValue(Me, CSng(pAttr.Value), Nothing)
                                Case "Double", "Decimal"
                                    pPInfo.SetValue(Me, CDbl(pAttr.Value), Nothing)
                                Case "String"
                                    pPInfo.SetValue(Me, pAttr.Value, Nothing)
                                Case "DateTime"
                                    pPInfo.SetValue(Me, CDate(pAttr.Value), Nothing)
                                Case "Boolean"
                                    pPInfo.SetValue(Me, CBool(pAttr.Value), Nothing)
                            End Select
                        End If
                    Else
                        ' Public constants are found here, but setting a constant throws, so
                        ' attributes carrying ClassId, InterfaceId or EventsId are skipped on
                        ' reload.
                        pFInfo = Me.GetType.GetField(pAttr.Name)
                        If Not pFInfo Is Nothing Then
                            Select Case pFInfo.FieldType.Name
                                Case "Object"
                                    t.InvokeMember(pAttr.Name, BindingFlags.SetField, Nothing, Me, pParams)
                                Case "String"
                                    pFInfo.SetValue(Me, pAttr.Value)
                                Case "Int32", "Int16", "Integer", "Int64"
                                    pFInfo.SetValue(Me, CInt(pAttr.Value))
                                Case "Single"
                                    pFInfo.SetValue(Me, CSng(pAttr.Value))
                                Case "Double", "Decimal"
                                    pFInfo.SetValue(Me, CDbl(pAttr.Value))
                                Case "String"
                                    pFInfo.SetValue(Me, pAttr.Value)
                                Case "DateTime"
                                    pFInfo.SetValue(Me, CDate(pAttr.Value))
                                Case "Boolean"
                                    pFInfo.SetValue(Me, CBool(pAttr.Value))
                            End Select
                        End If
                    End If
                Catch ex As Exception
                    'Do nothing
                End Try
            Next

            'Load elements
            Dim pnodeChld As System.Xml.XmlNode
            If pNode.HasChildNodes Then
                For Each pnodeChld In pNode.ChildNodes
                    Dim pObj As Object

                    Try
                        ' Type.GetType returns Nothing for an unknown name, and
                        ' CreateLoadableInstance then throws, which is what triggers the prefixed
                        ' retry. If the retry also fails, the child is skipped, so any child node
                        ' that names no type, such as a comment node, does not stop the load.
                        pObj = CreateLoadableInstance(System.Type.GetType(pnodeChld.Name))
                    Catch ex As System.Exception
                        Try
                            ' The retry prefixes ApConfigBasic.getAppNameBase and a dot to the
                            ' element name, so an element written with the bare type name, such as
                            ' "UniqueID", can still resolve to a namespace-qualified type.
                            pObj = CreateLoadableInstance(System.Type.GetType(ApConfigBasic.getAppNameBase & "." & pnodeChld.Name))
                        Catch
                            pObj = Nothing
                        End Try
                    End Try

                    If Not pObj Is Nothing Then
                        'Call object type's LoadXMLNode function with XML node
                        Dim m As System.Reflection.MethodInfo
                        Dim pInfo As System.Reflection.PropertyInfo
                        m = pObj.GetType.GetMethod(_LoadXMLNode)
                        If Not m Is Nothing Then
                            pParams(0) = pnodeChld
                            ' The child's Boolean result is ignored, but an exception inside it
                            ' ends the whole load with False.
                            m.Invoke(pObj, BindingFlags.Instance, Nothing, pParams, Nothing)

                            'set the value of this object to the parent property
                            pInfo = pObj.GetType.GetProperty(_Name)
                            If Not pInfo Is Nothing Then
                                Dim s As String
                                ' If the child's Name is Nothing, GetProperty below throws and the
                                ' whole load returns False, skipping the remaining children. A
                                ' name with no matching property just leaves the child unattached.
                                s = pInfo.GetValue(pObj, Nothing)

                                pInfo = Me.GetType.GetProperty(s)
                                If Not pInfo Is Nothing Then
                                    pParams(0) = pObj
                                    ' A child whose Name reads "Key" is assigned to this object's
                                    ' Key property; the property type must accept the child's
                                    ' type, or the assignment throws and the load returns False.
                                    t.InvokeMember(s, BindingFlags.SetProperty, Nothing, Me, pParams)
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            Return True
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns Nothing without throwing for a type with no public LoadXMLNode, which the caller
    ''' skips with no retry. A Nothing type, or one without a public parameterless constructor,
    ''' makes Activator.CreateInstance throw, and that exception sends the caller to its retry.
    ''' </summary>
    Private Shared Function CreateLoadableInstance(ByVal pType As System.Type) As Object
        'only types that can load themselves from an XML node are created
        If pType IsNot Nothing AndAlso pType.GetMethod(_LoadXMLNode) Is Nothing Then
            Return Nothing
        End If
        Return Activator.CreateInstance(pType)
    End Function

    ''' <summary>
    ''' Returns False and fills s only when o converts to a String; 5 gives s = "5". Nothing, a bare
    ''' Object, or a value whose conversion throws gives True, with s set to "" when an exception
    ''' occurred and left unchanged for a bare Object.
    ''' </summary>
    Public Shared Function IsTypeObject(ByVal o As Object, ByRef s As String) As Boolean
        Try
            If o.GetType.Name = "Object" Then
                Return True
            Else
                s = o
                Return False
            End If
        Catch ex As Exception
            s = ""
            Return True
        End Try
    End Function

    ''' <summary>
    ''' These three GUIDs are the identities named in the ComClass attribute for COM registration;
    ''' as public constants they are also returned as fields by the reflection in ToXMLNode.
    ''' </summary>
    Public Const ClassId As String = "642a2c97-9b61-45f6-81d7-5831bd931f49"

    Public Const InterfaceId As String = "0a71ffd1-2a2d-4a31-aef9-43ee148f4ae5"

    Public Const EventsId As String = "7c04bb5a-9e02-489b-b794-b97b4591ef1c"

End Class
