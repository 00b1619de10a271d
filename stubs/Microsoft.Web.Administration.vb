' Stand-in for Microsoft.Web.Administration, which no registry here serves and which needs IIS's
' native configuration system. It edits applicationHost.config and web.config as plain XML files,
' with the members that PDSEC calls.
Imports System.IO

Namespace Microsoft.Web.Administration

	' Opens the applicationHost.config named by IIS_APPHOST_CONFIG (else the current folder's);
	' every file it opens is written at CommitChanges and not before.
	Public Class ServerManager : Implements IDisposable

		Private ReadOnly Opened As New List(Of Configuration)
		Private ReadOnly Host As Configuration = Open(If(Environment.GetEnvironmentVariable("IIS_APPHOST_CONFIG"), "applicationHost.config"))

		Friend Function Open(fileName As String) As Configuration
			Dim config = New Configuration(Path.GetFullPath(fileName))
			Opened.Add(config)
			Return config
		End Function

		Public ReadOnly Property Sites(name As String) As Site
			Get
				Dim element = Host.Document...<site>.FirstOrDefault(Function(e) e.@name = name)
				Return If(element Is Nothing, Nothing, New Site With {.Server = Me, .Element = element, .Folder = Path.GetDirectoryName(Host.FileName)})
			End Get
		End Property

		Public Function GetApplicationHostConfiguration() As Configuration
			Return Host
		End Function

		Public Sub CommitChanges()
			For Each config In Opened
				Directory.CreateDirectory(Path.GetDirectoryName(config.FileName))
				config.Document.Save(config.FileName)
			Next
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class

	Public Class Site

		Friend Server As ServerManager
		Friend Element As XElement
		Friend Folder As String

		Public ReadOnly Property Applications(path As String) As Application
			Get
				Dim element = Me.Element.<application>.FirstOrDefault(Function(e) e.@path = path)
				Return If(element Is Nothing, Nothing, New Application With {.Site = Me, .Element = element})
			End Get
		End Property

	End Class

	Public Class Application

		Friend Site As Site
		Friend Element As XElement

		' The web.config in the physical path of the application's "/" virtual directory.
		Public Function GetWebConfiguration() As Configuration
			Dim directory = Element.<virtualDirectory>.First(Function(e) e.@path = "/")
			Return Site.Server.Open(Path.Combine(Site.Folder, directory.@physicalPath, "web.config"))
		End Function

	End Class

	Public Class Configuration

		Friend ReadOnly FileName As String
		Friend ReadOnly Document As XDocument

		Friend Sub New(fileName As String)
			Me.FileName = fileName
			Document = If(File.Exists(fileName), XDocument.Load(fileName), New XDocument(New XElement("configuration")))
		End Sub

		' Finds or creates the elements of the slash path, under the location element when given.
		Public Function GetSection(sectionPath As String, Optional location As String = Nothing) As ConfigurationSection
			Dim parent = Document.Root
			If location IsNot Nothing Then parent = Child(parent, "location", location)
			For Each name In sectionPath.Split("/"c)
				parent = Child(parent, name, Nothing)
			Next
			Return New ConfigurationSection With {.Element = parent}
		End Function

		Private Shared Function Child(parent As XElement, name As String, location As String) As XElement
			Dim element = parent.Elements(name).FirstOrDefault(Function(e) location Is Nothing OrElse e.@path = location)
			If element Is Nothing Then
				element = New XElement(name, If(location Is Nothing, Nothing, New XAttribute("path", location)))
				parent.Add(element)
			End If
			Return element
		End Function

	End Class

	' An XML element whose default property reads and writes its attributes.
	Public Class ConfigurationElement

		Friend Element As XElement

		Default Public Property Item(name As String) As Object
			Get
				Return GetAttributeValue(name)
			End Get
			Set(value As Object)
				Element.SetAttributeValue(name, value)
			End Set
		End Property

		Public Function GetAttributeValue(name As String) As Object
			Return Element.Attribute(name)?.Value
		End Function

		Public Function GetCollection() As ConfigurationElementCollection
			Return New ConfigurationElementCollection With {.Element = Element}
		End Function

	End Class

	Public Class ConfigurationSection : Inherits ConfigurationElement
	End Class

	Public Class ConfigurationElementCollection : Inherits ConfigurationElement

		Public Function GetEnumerator() As IEnumerator(Of ConfigurationElement)
			Return Element.<add>.Select(Function(e) New ConfigurationElement With {.Element = e}).GetEnumerator()
		End Function

		Public Function CreateElement(name As String) As ConfigurationElement
			Return New ConfigurationElement With {.Element = New XElement(name)}
		End Function

		Public Sub Add(element As ConfigurationElement)
			Me.Element.Add(element.Element)
		End Sub

	End Class

End Namespace
