' Stand-in for the DocuShare document server and its COM client libraries (DSServerMap,
' DSGATEWAYLib, DSITEMENUMLib), which can't be had here. The store is a local folder, the
' DocuShareStore appSetting: a collection is a folder named by its handle, and each item is its
' file, stored as <handle><extension>, beside <handle>.xml holding its title, description and
' custom properties. Sign-in is not rebuilt: Logon accepts any account.
Imports System.Configuration
Imports System.IO
Imports System.Xml.Linq

Namespace DSServerMap

    Public Class Server
        Public Property UserName As String
        Public Property Password As String
        Public Property DocuShareAddress As String

        Public Function Logon() As Integer
            Return 0
        End Function

        Public Function Open() As DSGATEWAYLib.GatewayHandler
            Return New DSGATEWAYLib.GatewayHandler
        End Function

        ''' <summary>"File" makes a new item to upload; any other name is the handle of a stored item.</summary>
        Public Function CreateObject(TypeOrHandle As String) As DSITEMENUMLib.ItemObj
            If TypeOrHandle = "File" Then Return New DSITEMENUMLib.ItemObj
            Return DSITEMENUMLib.ItemObj.Load(TypeOrHandle)
        End Function
    End Class

End Namespace

Namespace DSGATEWAYLib

    Public Class GatewayHandler
        Public Property DSMaxItems As Integer = 100
        Public Property DSDisplayName As String
        Public Property DSCollHandle As String
        Public Property DSItemListFile As String

        ''' <summary>
        ''' Writes the handles of the collection's items whose title contains Title, ignoring
        ''' case, one a line, to a new list file; at most DSMaxItems. The flags are not used.
        ''' </summary>
        Public Function Search(Flags As Integer, Title As String) As Integer
            Dim found As New List(Of String)
            Dim folder As String = Path.Combine(DSITEMENUMLib.ItemObj.StoreRoot(), DSCollHandle)
            If Directory.Exists(folder) Then
                For Each side As String In Directory.GetFiles(folder, "*.xml")
                    Dim item As DSITEMENUMLib.ItemObj = DSITEMENUMLib.ItemObj.FromSide(side)
                    If found.Count < DSMaxItems AndAlso item.Title.IndexOf(Title, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        found.Add(item.Handle)
                    End If
                Next
            End If
            DSItemListFile = Path.GetTempFileName()
            File.WriteAllLines(DSItemListFile, found)
            Return 0
        End Function
    End Class

End Namespace

Namespace DSITEMENUMLib

    Public Class ItemEnum
        Private _handles As String() = {}
        Private _position As Integer

        ''' <summary>Reads a list file that Search wrote; the flags are not used.</summary>
        Public Function load(Flags As Integer, ListFile As String) As Integer
            _handles = File.ReadAllLines(ListFile)
            _position = 0
            Return 0
        End Function

        Public Sub reset()
            _position = 0
        End Sub

        ''' <summary>The 1-based position of the next item, 0 when none is left.</summary>
        Public ReadOnly Property NextPos As Integer
            Get
                Return If(_position < _handles.Length, _position + 1, 0)
            End Get
        End Property

        Public Function nextItem() As ItemObj
            _position += 1
            Return ItemObj.Load(_handles(_position - 1))
        End Function
    End Class

    Public Class ItemObj
        ''' <summary>The handle of the collection the item is in.</summary>
        Public Property Parent As String
        ''' <summary>The full path of the file to upload.</summary>
        Public Property Name As String
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property Handle As String
        Private ReadOnly _customProps As New XElement("customProps")

        Public Sub set_CustomProp(PropName As String, PropType As Integer, Value As Object)
            _customProps.Add(New XElement("prop", New XAttribute("name", PropName), New XAttribute("type", PropType), If(Value, "").ToString()))
        End Sub

        ''' <summary>Stores the file in the Parent collection under a new handle; 1 when the file or collection is missing.</summary>
        Public Function DSUpload() As Integer
            If String.IsNullOrEmpty(Parent) OrElse Not File.Exists(Name) Then Return 1
            Dim folder As String = Path.Combine(StoreRoot(), Parent)
            Directory.CreateDirectory(folder)
            ' The store's last handle number is kept in a counter file, so a handle is never reused.
            Dim counter As String = Path.Combine(StoreRoot(), "last-handle.txt")
            Dim last As Integer = If(File.Exists(counter), CInt(File.ReadAllText(counter)), 0) + 1
            File.WriteAllText(counter, last.ToString())
            Handle = "File-" & last
            File.Copy(Name, Path.Combine(folder, Handle & Path.GetExtension(Name)))
            Dim side As New XElement("item", New XAttribute("handle", Handle), New XAttribute("parent", Parent),
                New XElement("name", Path.GetFileName(Name)), New XElement("title", Title),
                New XElement("description", If(Description, "")), _customProps)
            side.Save(Path.Combine(folder, Handle & ".xml"))
            Return 0
        End Function

        ''' <summary>Removes the item and its side file from the Parent collection; 1 when it isn't there.</summary>
        Public Function DSDelete() As Integer
            Dim side As String = Path.Combine(StoreRoot(), Parent, Handle & ".xml")
            If Not File.Exists(side) Then Return 1
            Dim stored As String = Path.ChangeExtension(side, Path.GetExtension(XElement.Load(side).Element("name").Value))
            If File.Exists(stored) Then File.Delete(stored)
            File.Delete(side)
            Return 0
        End Function

        Friend Shared Function StoreRoot() As String
            Return ConfigurationManager.AppSettings("DocuShareStore")
        End Function

        ''' <summary>Opens a stored item by its handle, from whichever collection holds it.</summary>
        Friend Shared Function Load(ItemHandle As String) As ItemObj
            Dim sides As String() = Directory.GetFiles(StoreRoot(), ItemHandle & ".xml", SearchOption.AllDirectories)
            If sides.Length = 0 Then Throw New FileNotFoundException("No DocuShare item " & ItemHandle)
            Return FromSide(sides(0))
        End Function

        ''' <summary>Reads a stored item from its side file.</summary>
        Friend Shared Function FromSide(SidePath As String) As ItemObj
            Dim side As XElement = XElement.Load(SidePath)
            Dim item As New ItemObj
            item.Handle = side.Attribute("handle").Value
            item.Parent = side.Attribute("parent").Value
            item.Name = side.Element("name").Value
            item.Title = side.Element("title").Value
            item.Description = side.Element("description").Value
            item._customProps.Add(side.Element("customProps").Elements())
            Return item
        End Function
    End Class

End Namespace
