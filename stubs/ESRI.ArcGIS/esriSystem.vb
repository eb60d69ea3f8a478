' Stands in for ArcObjects' namespace ESRI.ArcGIS.esriSystem, written from this project's calls:
' property sets that save to and load from a stream, UIDs and the class registry they read
' ProgIDs from, a memory blob stream, arrays, the extension interfaces and IPersistStream.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.esriSystem

#Region "Enums and structures"

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Public Enum esriSystemMessageTypes
        esriSystemMessageInformation = 0
        esriSystemMessageWarning = 1
        esriSystemMessageError = 2
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Public Structure _ULARGE_INTEGER
        Public QuadPart As ULong
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

#End Region

#Region "Streams"

    ''' <summary>A sequential byte stream (the COM IStream, in managed form).</summary>
    Public Interface IStream
        ''' <summary>Reads up to count bytes into buffer at offset; returns the number read.</summary>
        Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        ''' <summary>Writes count bytes of buffer from offset.</summary>
        Sub Write(buffer As Byte(), offset As Integer, count As Integer)
    End Interface

    Public Interface IBlobStream
        Sub SaveToFile(path As String)
        Sub LoadFromFile(path As String)
        ReadOnly Property Size As Integer
    End Interface

    Public Interface IMemoryBlobStream
        Inherits IBlobStream
    End Interface

    ''' <summary>An in-memory stream: what is written is read back from the start; saves to and
    ''' loads from a file.</summary>
    Public Class MemoryBlobStream
        Implements IStream, IMemoryBlobStream

        Private m_data As New MemoryStream()
        ''' <summary>
        ''' Reads keep their own position here, and every Write appends at the end, so reading and
        ''' writing never move each other's place. A COM IStream such as ArcObjects'
        ''' MemoryBlobStream shares one seek pointer between reads and writes.
        ''' </summary>
        Private m_readPos As Long

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IStream.Read
            m_data.Position = m_readPos
            Dim n As Integer = m_data.Read(buffer, offset, count)
            m_readPos = m_data.Position
            Return n
        End Function

        Public Sub Write(buffer As Byte(), offset As Integer, count As Integer) Implements IStream.Write
            m_data.Seek(0, SeekOrigin.End)
            m_data.Write(buffer, offset, count)
        End Sub

        Public Sub SaveToFile(path As String) Implements IBlobStream.SaveToFile
            File.WriteAllBytes(path, m_data.ToArray())
        End Sub

        Public Sub LoadFromFile(path As String) Implements IBlobStream.LoadFromFile
            m_data = New MemoryStream()
            Dim bytes As Byte() = File.ReadAllBytes(path)
            m_data.Write(bytes, 0, bytes.Length)
            m_readPos = 0
        End Sub

        Public ReadOnly Property Size As Integer Implements IBlobStream.Size
            Get
                Return CInt(m_data.Length)
            End Get
        End Property
    End Class

    Public Class MemoryBlobStreamClass
        Inherits MemoryBlobStream
    End Class

    ''' <summary>Reads and writes primitive values on an IStream (little endian, as BinaryWriter).</summary>
    Public NotInheritable Class StreamValues
        Private Sub New()
        End Sub

        Private Const TagNothing As Byte = 0
        Private Const TagString As Byte = 1
        Private Const TagInteger As Byte = 2
        Private Const TagDouble As Byte = 3
        Private Const TagBoolean As Byte = 4
        Private Const TagDate As Byte = 5
        Private Const TagLong As Byte = 6
        Private Const TagShort As Byte = 7
        Private Const TagSingle As Byte = 8
        Private Const TagByte As Byte = 9
        Private Const TagDecimal As Byte = 10
        Private Const TagArray As Byte = 11
        Private Const TagPersist As Byte = 12
        Private Const TagDBNull As Byte = 13

        Private Shared Sub WriteBytes(pstm As IStream, bytes As Byte())
            pstm.Write(bytes, 0, bytes.Length)
        End Sub

        Private Shared Function ReadBytes(pstm As IStream, count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim n As Integer = pstm.Read(buffer, done, count - done)
                If n <= 0 Then Throw New EndOfStreamException()
                done += n
            End While
            Return buffer
        End Function

        Public Shared Sub WriteInt32(pstm As IStream, value As Integer)
            WriteBytes(pstm, BitConverter.GetBytes(value))
        End Sub

        Public Shared Function ReadInt32(pstm As IStream) As Integer
            Return BitConverter.ToInt32(ReadBytes(pstm, 4), 0)
        End Function

        Public Shared Sub WriteDouble(pstm As IStream, value As Double)
            WriteBytes(pstm, BitConverter.GetBytes(value))
        End Sub

        Public Shared Function ReadDouble(pstm As IStream) As Double
            Return BitConverter.ToDouble(ReadBytes(pstm, 8), 0)
        End Function

        Public Shared Sub WriteString(pstm As IStream, value As String)
            If value Is Nothing Then
                WriteInt32(pstm, -1)
                Return
            End If
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(value)
            WriteInt32(pstm, bytes.Length)
            WriteBytes(pstm, bytes)
        End Sub

        Public Shared Function ReadString(pstm As IStream) As String
            Dim length As Integer = ReadInt32(pstm)
            If length < 0 Then Return Nothing
            Return System.Text.Encoding.UTF8.GetString(ReadBytes(pstm, length))
        End Function

        ''' <summary>Writes a value: primitives, arrays of them, and objects that persist
        ''' themselves through IPersistStream.</summary>
        Public Shared Sub WriteValue(pstm As IStream, value As Object)
            If value Is Nothing Then
                WriteBytes(pstm, {TagNothing})
            ElseIf TypeOf value Is DBNull Then
                WriteBytes(pstm, {TagDBNull})
            ElseIf TypeOf value Is String Then
                WriteBytes(pstm, {TagString}) : WriteString(pstm, CStr(value))
            ElseIf TypeOf value Is Boolean Then
                WriteBytes(pstm, {TagBoolean, CByte(If(CBool(value), 1, 0))})
            ElseIf TypeOf value Is Date Then
                WriteBytes(pstm, {TagDate}) : WriteBytes(pstm, BitConverter.GetBytes(CDate(value).ToBinary()))
            ElseIf TypeOf value Is Double Then
                WriteBytes(pstm, {TagDouble}) : WriteDouble(pstm, CDbl(value))
            ElseIf TypeOf value Is Single Then
                WriteBytes(pstm, {TagSingle}) : WriteBytes(pstm, BitConverter.GetBytes(CSng(value)))
            ElseIf TypeOf value Is Decimal Then
                WriteBytes(pstm, {TagDecimal}) : WriteString(pstm, CDec(value).ToString(Globalization.CultureInfo.InvariantCulture))
            ElseIf TypeOf value Is Long OrElse TypeOf value Is ULong OrElse TypeOf value Is UInteger Then
                WriteBytes(pstm, {TagLong}) : WriteBytes(pstm, BitConverter.GetBytes(CLng(value)))
            ElseIf TypeOf value Is Short OrElse TypeOf value Is UShort Then
                WriteBytes(pstm, {TagShort}) : WriteBytes(pstm, BitConverter.GetBytes(CShort(value)))
            ElseIf TypeOf value Is Byte Then
                WriteBytes(pstm, {TagByte, CByte(value)})
            ElseIf TypeOf value Is Integer OrElse TypeOf value Is SByte OrElse value.GetType().IsEnum Then
                WriteBytes(pstm, {TagInteger}) : WriteInt32(pstm, Convert.ToInt32(value))
            ElseIf TypeOf value Is Array Then
                Dim items As Array = CType(value, Array)
                WriteBytes(pstm, {TagArray})
                WriteString(pstm, value.GetType().GetElementType().AssemblyQualifiedName)
                WriteInt32(pstm, items.Length)
                For Each item As Object In items
                    WriteValue(pstm, item)
                Next
            ElseIf TypeOf value Is IPersistStream Then
                WriteBytes(pstm, {TagPersist})
                WriteString(pstm, value.GetType().AssemblyQualifiedName)
                CType(value, IPersistStream).Save(pstm, 0)
            Else
                Throw New NotSupportedException("A value of type " & value.GetType().FullName & " cannot be written to a stream.")
            End If
        End Sub

        Public Shared Function ReadValue(pstm As IStream) As Object
            Dim tag As Byte = ReadBytes(pstm, 1)(0)
            Select Case tag
                Case TagNothing : Return Nothing
                Case TagDBNull : Return DBNull.Value
                Case TagString : Return ReadString(pstm)
                Case TagBoolean : Return ReadBytes(pstm, 1)(0) <> 0
                Case TagDate : Return Date.FromBinary(BitConverter.ToInt64(ReadBytes(pstm, 8), 0))
                Case TagDouble : Return ReadDouble(pstm)
                Case TagSingle : Return BitConverter.ToSingle(ReadBytes(pstm, 4), 0)
                Case TagDecimal : Return Decimal.Parse(ReadString(pstm), Globalization.CultureInfo.InvariantCulture)
                Case TagLong : Return BitConverter.ToInt64(ReadBytes(pstm, 8), 0)
                Case TagShort : Return BitConverter.ToInt16(ReadBytes(pstm, 2), 0)
                Case TagByte : Return ReadBytes(pstm, 1)(0)
                Case TagInteger : Return ReadInt32(pstm)
                Case TagArray
                    Dim elementType As Type = Type.GetType(ReadString(pstm), True)
                    Dim items As Array = Array.CreateInstance(elementType, ReadInt32(pstm))
                    For i As Integer = 0 To items.Length - 1
                        items.SetValue(ReadValue(pstm), i)
                    Next
                    Return items
                Case TagPersist
                    Dim item As Object = Activator.CreateInstance(Type.GetType(ReadString(pstm), True))
                    CType(item, IPersistStream).Load(pstm)
                    Return item
                Case Else
                    Throw New InvalidDataException("Unknown value tag " & tag & " in stream.")
            End Select
        End Function
    End Class

#End Region

#Region "Persistence"

    Public Interface IPersist
        Sub GetClassID(ByRef pClassID As Guid)
    End Interface

    Public Interface IPersistStream
        Inherits IPersist
        Shadows Sub GetClassID(ByRef pClassID As Guid)
        Sub IsDirty()
        Sub Load(pstm As IStream)
        Sub Save(pstm As IStream, fClearDirty As Integer)
        Sub GetSizeMax(ByRef pcbSize As _ULARGE_INTEGER)
    End Interface

    Public Interface IClone
        Function Clone() As IClone
        Function IsEqual(other As IClone) As Boolean
        Function IsIdentical(other As IClone) As Boolean
        Sub Assign(src As IClone)
    End Interface

#End Region

#Region "Property sets"

    Public Interface IPropertySet
        ReadOnly Property Count As Integer
        Function GetProperty(Name As String) As Object
        Sub SetProperty(Name As String, Value As Object)
        Sub GetAllProperties(ByRef names As Object, ByRef values As Object)
        Sub SetProperties(names As Object, values As Object)
        Function HasProperty(Name As String) As Boolean
        Sub RemoveProperty(Name As String)
        Function IsEqual(PropertySet As IPropertySet) As Boolean
    End Interface

    Public Interface IPropertySet2
        Inherits IPropertySet
    End Interface

    ''' <summary>Named values kept in insertion order; names compare without case, as in
    ''' ArcObjects. Saves all entries to a stream and reads them back in order.</summary>
    <ComVisible(True), Guid("588E5A11-D09B-11D1-AA7C-00C04FA33A15")>
    Public Class PropertySet
        Implements IPropertySet2, IPersistStream, IClone

        Private ReadOnly m_names As New List(Of String)
        Private ReadOnly m_values As New List(Of Object)
        Private m_dirty As Boolean

        Private Function IndexOf(Name As String) As Integer
            For i As Integer = 0 To m_names.Count - 1
                If String.Equals(m_names(i), Name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return m_names.Count
            End Get
        End Property

        Public Function GetProperty(Name As String) As Object Implements IPropertySet.GetProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then Throw New COMException("Property " & Name & " not found.", &H80004005)
            Return m_values(i)
        End Function

        Public Sub SetProperty(Name As String, Value As Object) Implements IPropertySet.SetProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then
                m_names.Add(Name)
                m_values.Add(Value)
            Else
                m_values(i) = Value
            End If
            m_dirty = True
        End Sub

        Public Sub GetAllProperties(ByRef names As Object, ByRef values As Object) Implements IPropertySet.GetAllProperties
            names = m_names.ToArray()
            values = m_values.ToArray()
        End Sub

        Public Sub SetProperties(names As Object, values As Object) Implements IPropertySet.SetProperties
            Dim nameArray As Array = CType(names, Array)
            Dim valueArray As Array = CType(values, Array)
            If nameArray Is Nothing Then Return
            For i As Integer = 0 To nameArray.Length - 1
                SetProperty(CStr(nameArray.GetValue(i)), valueArray.GetValue(i))
            Next
        End Sub

        Public Function HasProperty(Name As String) As Boolean Implements IPropertySet.HasProperty
            Return IndexOf(Name) >= 0
        End Function

        Public Sub RemoveProperty(Name As String) Implements IPropertySet.RemoveProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then Return
            m_names.RemoveAt(i)
            m_values.RemoveAt(i)
            m_dirty = True
        End Sub

        Public Function IsEqual(PropertySet As IPropertySet) As Boolean Implements IPropertySet.IsEqual
            If PropertySet Is Nothing OrElse PropertySet.Count <> Count Then Return False
            For i As Integer = 0 To m_names.Count - 1
                If Not PropertySet.HasProperty(m_names(i)) Then Return False
                If Not Object.Equals(PropertySet.GetProperty(m_names(i)), m_values(i)) Then Return False
            Next
            Return True
        End Function

        Public Sub GetClassID(ByRef pClassID As Guid) Implements IPersistStream.GetClassID, IPersist.GetClassID
            pClassID = GetType(PropertySet).GUID
        End Sub

        ''' <summary>As the COM method, this signals through an exception-free call only; the
        ''' dirty state is read with Dirty.</summary>
        Public Sub IsDirty() Implements IPersistStream.IsDirty
        End Sub

        Public ReadOnly Property Dirty As Boolean
            Get
                Return m_dirty
            End Get
        End Property

        Public Sub Load(pstm As IStream) Implements IPersistStream.Load
            m_names.Clear()
            m_values.Clear()
            Dim n As Integer = StreamValues.ReadInt32(pstm)
            For i As Integer = 1 To n
                m_names.Add(StreamValues.ReadString(pstm))
                m_values.Add(StreamValues.ReadValue(pstm))
            Next
            m_dirty = False
        End Sub

        Public Sub Save(pstm As IStream, fClearDirty As Integer) Implements IPersistStream.Save
            StreamValues.WriteInt32(pstm, m_names.Count)
            For i As Integer = 0 To m_names.Count - 1
                StreamValues.WriteString(pstm, m_names(i))
                StreamValues.WriteValue(pstm, m_values(i))
            Next
            If fClearDirty <> 0 Then m_dirty = False
        End Sub

        Public Sub GetSizeMax(ByRef pcbSize As _ULARGE_INTEGER) Implements IPersistStream.GetSizeMax
            Dim probe As New MemoryBlobStream()
            Save(probe, 0)
            pcbSize.QuadPart = CULng(probe.Size)
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As New PropertySetClass()
            copy.SetProperties(m_names.ToArray(), m_values.ToArray())
            Return copy
        End Function

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Return IsEqual(TryCast(other, IPropertySet))
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function

        Public Sub Assign(src As IClone) Implements IClone.Assign
            Dim names As Object = Nothing, values As Object = Nothing
            CType(src, IPropertySet).GetAllProperties(names, values)
            m_names.Clear()
            m_values.Clear()
            SetProperties(names, values)
        End Sub
    End Class

    Public Class PropertySetClass
        Inherits PropertySet
    End Class

#End Region

#Region "UID"

    Public Interface IUID
        Property Value As Object
        Property SubType As Integer
        Sub Generate()
    End Interface

    ''' <summary>The classes of the loaded assemblies as the COM registry knows them: a class by its
    ''' ProgID or class GUID, and a class's ProgID and GUID (shared by the host and UID).</summary>
    Public NotInheritable Class ClassRegistry

        Public Shared ReadOnly Types As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The class of a loaded assembly (not of the framework) whose ProgId or class GUID
        ''' is id ("{guid}" or a ProgID), as ArcMap finds registered components; Nothing when there
        ''' is none.</summary>
        Public Shared Function FindClass(id As String) As Type
            Dim key As String = If(IsGuid(id), New Guid(id).ToString("B"), id)
            Dim found As Type = Nothing
            If Types.TryGetValue(key, found) Then Return found
            For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If asm.GlobalAssemblyCache Then Continue For
                For Each t As Type In LoadableTypes(asm)
                    If String.Equals(ProgIdOf(t), key, StringComparison.OrdinalIgnoreCase) OrElse ClassIdOf(t) = key Then found = t
                Next
            Next
            Types(key) = found
            Return found
        End Function

        Public Shared Function LoadableTypes(asm As Reflection.Assembly) As Type()
            If asm.IsDynamic Then Return New Type() {}
            Try
                Return asm.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                Return Array.FindAll(ex.Types, Function(t) t IsNot Nothing)
            End Try
        End Function

        Public Shared Function ProgIdOf(t As Type) As String
            Dim a As ProgIdAttribute = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute), False), ProgIdAttribute)
            Return If(a Is Nothing, Nothing, a.Value)
        End Function

        ''' <summary>The class GUID as "{...}" from ComClassAttribute's ClassID or GuidAttribute.</summary>
        Public Shared Function ClassIdOf(t As Type) As String
            Dim com As Microsoft.VisualBasic.ComClassAttribute = CType(Attribute.GetCustomAttribute(t, GetType(Microsoft.VisualBasic.ComClassAttribute), False), Microsoft.VisualBasic.ComClassAttribute)
            If com IsNot Nothing AndAlso IsGuid(com.ClassID) Then Return New Guid(com.ClassID).ToString("B")
            Dim g As GuidAttribute = CType(Attribute.GetCustomAttribute(t, GetType(GuidAttribute), False), GuidAttribute)
            Return If(g Is Nothing, Nothing, New Guid(g.Value).ToString("B"))
        End Function

        Public Shared Function IsGuid(id As String) As Boolean
            Dim g As Guid
            Return id IsNot Nothing AndAlso Guid.TryParse(id, g)
        End Function
    End Class

    ''' <summary>A class or interface id: a GUID in braces or a ProgID. As in COM, the ProgID of a
    ''' class that is there (a loaded class with that ProgId) is kept as its class GUID, read back
    ''' as "{XXXXXXXX-...}"; any other ProgID is kept as it is.</summary>
    Public Class UID
        Implements IUID

        Private m_value As Object
        Private m_subType As Integer

        Public Property Value As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(value As Object)
                m_value = value
                If TypeOf value Is String AndAlso Not ClassRegistry.IsGuid(CStr(value)) Then
                    ' The ProgID is looked up through ClassRegistry among the classes of loaded
                    ' assemblies, not in the Windows registry as ArcObjects' UID does through COM.
                    ' A component that is registered on the machine but not loaded therefore keeps
                    ' its ProgID as the value.
                    Dim found As Type = ClassRegistry.FindClass(CStr(value))
                    If found IsNot Nothing AndAlso ClassRegistry.ClassIdOf(found) IsNot Nothing Then m_value = ClassRegistry.ClassIdOf(found).ToUpperInvariant()
                End If
            End Set
        End Property

        Public Property SubType As Integer Implements IUID.SubType
            Get
                Return m_subType
            End Get
            Set(value As Integer)
                m_subType = value
            End Set
        End Property

        Public Sub Generate() Implements IUID.Generate
            m_value = Guid.NewGuid().ToString("B").ToUpperInvariant()
        End Sub

        Public Overrides Function ToString() As String
            Return CStr(m_value)
        End Function
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

#End Region

#Region "Array"

    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(index As Integer) As Object
        Sub Add(unk As Object)
        Sub Insert(index As Integer, unk As Object)
        Sub Remove(index As Integer)
        Sub RemoveAll()
    End Interface

    ''' <summary>An ordered list of objects.</summary>
    Public Class ArrayClass
        Implements IArray

        Private ReadOnly m_items As New List(Of Object)

        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Element(index As Integer) As Object Implements IArray.Element
            Get
                Return m_items(index)
            End Get
        End Property

        Public Sub Add(unk As Object) Implements IArray.Add
            m_items.Add(unk)
        End Sub

        Public Sub Insert(index As Integer, unk As Object) Implements IArray.Insert
            m_items.Insert(index, unk)
        End Sub

        Public Sub Remove(index As Integer) Implements IArray.Remove
            m_items.RemoveAt(index)
        End Sub

        Public Sub RemoveAll() Implements IArray.RemoveAll
            m_items.Clear()
        End Sub
    End Class

#End Region

#Region "Extensions"

    Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IExtensionConfig
        ReadOnly Property ProductName As String
        ReadOnly Property Description As String
        Property State As esriExtensionState
    End Interface

#End Region

End Namespace
