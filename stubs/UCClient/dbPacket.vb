' A working stand-in for the maker's UCClient library, which can't be had: a packet is a named
' XML element and its items are child elements. A name may be a path with "\" between parts.
Imports System.Xml
Public Class dbPacket

	Private mNode As XmlElement

	Public Sub New()
		Me.New("Packet")
	End Sub
	Public Sub New(ByVal sName As String)
		mNode = New XmlDocument().CreateElement(sName)
	End Sub
	Friend Sub New(ByVal oNode As XmlElement)
		mNode = oNode
	End Sub

	Public ReadOnly Property Name() As String
		Get
			Return mNode.Name
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return mNode.SelectNodes("*").Count
		End Get
	End Property

	Public ReadOnly Property OuterXml() As String
		Get
			Return mNode.OuterXml
		End Get
	End Property

	Public Property Value(ByVal sName As String, Optional ByVal oDefault As Object = "") As Object
		Get
			Dim oNode As XmlElement = FindNode(sName, False)
			If oNode Is Nothing Then Return oDefault
			Return oNode.InnerText
		End Get
		Set(ByVal oValue As Object)
			FindNode(sName, True).InnerText = oValue & ""
		End Set
	End Property

	Public Function SubPacket(ByVal sName As String, Optional ByVal bCanCreate As Boolean = False) As dbPacket
		Dim oNode As XmlElement = FindNode(sName, bCanCreate)
		If oNode Is Nothing Then Return Nothing
		Return New dbPacket(oNode)
	End Function

	Public Sub Remove(ByVal sName As String)
		Dim oNode As XmlElement = FindNode(sName, False)
		If oNode IsNot Nothing AndAlso oNode IsNot mNode Then oNode.ParentNode.RemoveChild(oNode)
	End Sub

	' A value replaces the same-named one; a sub-packet is merged item by item.
	Public Sub Merge(ByVal Packet As dbPacket)
		For Each oItem As XmlElement In Packet.mNode.SelectNodes("*")
			If oItem.SelectNodes("*").Count > 0 Then
				SubPacket(oItem.Name, True).Merge(New dbPacket(oItem))
			Else
				Value(oItem.Name) = oItem.InnerText
			End If
		Next
	End Sub

	Private Function FindNode(ByVal sName As String, ByVal bCanCreate As Boolean) As XmlElement
		Dim oNode As XmlElement = mNode
		For Each sPart As String In Split(sName, "\")
			If Len(sPart) = 0 Then Continue For
			If oNode(sPart) Is Nothing Then
				If Not bCanCreate Then Return Nothing
				oNode.AppendChild(oNode.OwnerDocument.CreateElement(sPart))
			End If
			oNode = oNode(sPart)
		Next
		Return oNode
	End Function

End Class
