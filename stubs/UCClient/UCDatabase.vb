' A working stand-in for the maker's UCClient library, which can't be had.
Imports System.Xml
Public Module UCDatabase

	' Empty or unparsable text gives an empty packet (Count 0) and raises nothing.
	Public Function StringToPacket(ByVal sText As String) As dbPacket
		Dim oDocument As New XmlDocument
		Try
			oDocument.LoadXml(sText)
		Catch
			Return New dbPacket
		End Try
		Return New dbPacket(oDocument.DocumentElement)
	End Function

End Module
