' Builds an XML message through a caller-supplied XmlTextWriter, with each routine writing one
' fragment from DataRow columns read by fixed index. AddPackage opens data, pac:package and
' pac:elements and leaves all three open, so the caller must close them after writing its content.
' AddReceiver and AddReason write person fields and both pass identity documents to
' AddIdentityDoc. AddFact writes an assignment fact and ends by closing one element more than it
' opens, so an enclosing element must already be open. Optional values go through XMLWriteElement,
' which drops empty ones.
Imports System.Xml

Module mdlXMLExport
	''' <summary>
	''' An empty or Nothing value writes no element at all rather than an empty tag, because Len
	''' returns 0 for both; this is how optional fields are left out.
	''' </summary>
	Public Sub XMLWriteElement(ByVal myXml As XmlTextWriter, ByVal strName As String, ByVal str As String)
		If Len(str) > 0 Then
			myXml.WriteStartElement(strName)
			myXml.WriteString(str)
			myXml.WriteEndElement()
		End If
	End Sub
	
	Public Sub AddPackage(ByVal myXML As XmlTextWriter)
		myXML.WriteStartElement("data")
		' Later elements are written with the pac, smev, egisso, prsn and af prefixes in their
		' names, and these declarations on the root element are what bind those prefixes.
		myXML.WriteAttributeString("xmlns", "urn://egisso-ru/msg/10.06.S/1.0.2")
		myXML.WriteAttributeString("xmlns:pac", "urn://egisso-ru/types/package-RAF/1.0.3")
		myXML.WriteAttributeString("xmlns:smev", "urn://x-artefacts-smev-gov-ru/supplementary/commons/1.0.1")
		myXML.WriteAttributeString("xmlns:egisso", "urn://egisso-ru/types/basic/1.0.4")
		myXML.WriteAttributeString("xmlns:prsn", "urn://egisso-ru/types/prsn-info/1.0.3")
		myXML.WriteAttributeString("xmlns:af", "urn://egisso-ru/types/assignment-fact/1.0.3")
		
		' Сведения о пачке
		myXML.WriteStartElement("pac:package")
		
		' Идентификатор пакета
		myXML.WriteStartElement("pac:packageID")
		' A new GUID on every call, so two packages written in one run get different identifiers.
		myXML.WriteString(System.Guid.NewGuid.ToString())
		myXML.WriteEndElement()
		
		' Сведения
		myXML.WriteStartElement("pac:elements")
	End Sub
	
	''' <summary>
	''' Column layout: 1 SNILS, 2 family name, 3 first name, 4 patronymic, 5 gender, 6 birth date, 7
	''' to 9 optional extras, 10 to 14 identity document; column 0 is not read. No wrapping element
	''' is written here, unlike AddReason.
	''' </summary>
	Public Sub AddReceiver(ByVal myXML As XmlTextWriter, ByVal foundRows As DataRow)
		myXML.WriteStartElement("prsn:SNILS")
		myXML.WriteString(foundRows(1))
		myXML.WriteEndElement()
		
		myXML.WriteStartElement("smev:FamilyName")
		myXML.WriteString(foundRows(2))
		myXML.WriteEndElement()
		
		myXML.WriteStartElement("smev:FirstName")
		myXML.WriteString(foundRows(3))
		myXML.WriteEndElement()
		
		XMLWriteElement(myXML, "smev:Patronymic", foundRows(4))
		
		myXML.WriteStartElement("prsn:Gender")
		myXML.WriteString(foundRows(5))
		myXML.WriteEndElement()

		myXML.WriteStartElement("prsn:BirthDate")
		myXML.WriteString(foundRows(6))
		myXML.WriteEndElement()

		XMLWriteElement(myXML, "prsn:BirthPlace", foundRows(7))

		XMLWriteElement(myXML, "prsn:PhoneNumber", foundRows(8))

		XMLWriteElement(myXML, "prsn:Citizenship", foundRows(9))

		AddIdentityDoc(myXML, foundRows)
	End Sub

	''' <summary>
	''' Each row becomes one prsn:prsnInfo element with the same column layout as AddReceiver; an
	''' empty array has upper bound -1, so nothing is written.
	''' </summary>
	Public Sub AddReason(ByVal myXML As XmlTextWriter, ByVal foundRows() As DataRow)
		For i As Integer = 0 To foundRows.GetUpperBound(0)
			myXML.WriteStartElement("prsn:prsnInfo")
			
			myXML.WriteStartElement("prsn:SNILS")
			myXML.WriteString(foundRows(i)(1))
			myXML.WriteEndElement()
			
			myXML.WriteStartElement("smev:FamilyName")
			myXML.WriteString(foundRows(i)(2))
			myXML.WriteEndElement()
			
			myXML.WriteStartElement("smev:FirstName")
			myXML.WriteString(foundRows(i)(3))
			myXML.WriteEndElement()
			
			XMLWriteElement(myXML, "smev:Patronymic", foundRows(i)(4))
			
			myXML.WriteStartElement("prsn:Gender")
			myXML.WriteString(foundRows(i)(5))
			myXML.WriteEndElement()
			
			myXML.WriteStartElement("prsn:BirthDate")
			myXML.WriteString(foundRows(i)(6))
			myXML.WriteEndElement()
			
			XMLWriteElement(myXML, "prsn:BirthPlace", foundRows(i)(7))
			
			XMLWriteElement(myXML, "prsn:PhoneNumber", foundRows(i)(8))
			
			XMLWriteElement(myXML, "prsn:Citizenship", foundRows(i)(9))
			
			AddIdentityDoc(myXML, foundRows(i))
			
			myXML.WriteEndElement()
		Next i
	End Sub
	
	''' <summary>
	''' This row uses a different layout from the person rows: columns 2 to 27 are read and columns
	''' 0 and 1 are not.
	''' </summary>
	Public Sub AddFact(ByVal myXML As XmlTextWriter, ByVal foundRows As DataRow)
		myXML.WriteStartElement("af:LMSZID")
		myXML.WriteString(foundRows(2))
		myXML.WriteEndElement()
		
		myXML.WriteStartElement("af:categoryID")
		myXML.WriteString(foundRows(3))
		myXML.WriteEndElement()
		
		myXML.WriteStartElement("af:decision_date")
		myXML.WriteString(foundRows(4))
		myXML.WriteEndElement()
		
		myXML.WriteStartElement("af:dateStart")
		myXML.WriteString(foundRows(5))
		myXML.WriteEndElement()
		
		XMLWriteElement(myXML, "af:dateFinish", foundRows(6))
		
		
		myXML.WriteStartElement("af:needsCriteria")
		
		myXML.WriteStartElement("af:usingSign")
		myXML.WriteString(foundRows(7))
		myXML.WriteEndElement()
		
		XMLWriteElement(myXML, "af:criteria", foundRows(8))
		
		myXML.WriteEndElement()
		
		
		myXML.WriteStartElement("af:assignment_info")
		
		' Only one form is written, chosen by the first non-empty amount column in the order 9
		' monetary, 10 natural, 16 exemption, 22 service. For example, a row with column 9 empty
		' and column 16 set to 500 writes af:exemptionForm even if column 22 is also filled. If
		' all four are empty, af:assignment_info is left empty.
		If Len(foundRows(9)) > 0 Then
			' Денежная форма меры социальной поддержки
			myXML.WriteStartElement("af:monetary_form")
			
			myXML.WriteStartElement("af:amount")
			myXML.WriteString(foundRows(9))
			myXML.WriteEndElement()
			
			myXML.WriteEndElement()
		ElseIf Len(foundRows(10)) > 0 Then
			' Натуральная форма меры социальной поддержки
			myXML.WriteStartElement("af:natural_form")
			
			myXML.WriteStartElement("af:amount")
			myXML.WriteString(foundRows(10))
			myXML.WriteEndElement()
			
			' The measuryCode column wins over the OKEICode column; if both are empty, no unit
			' element is written.
			If Len(foundRows(11)) > 0 Then
				myXML.WriteStartElement("af:measuryCode")
				myXML.WriteString(foundRows(11))
				myXML.WriteEndElement()
			ElseIf Len(foundRows(12)) > 0 Then
				myXML.WriteStartElement("af:OKEICode")
				myXML.WriteString(foundRows(12))
				myXML.WriteEndElement()
			End If
			
			XMLWriteElement(myXML, "af:content", foundRows(13))
			
			XMLWriteElement(myXML, "af:comment", foundRows(14))
			
			myXML.WriteStartElement("af:equivalentAmount")
			myXML.WriteString(foundRows(15))
			myXML.WriteEndElement()
			
			myXML.WriteEndElement()
		ElseIf Len(foundRows(16)) > 0 Then
			' Форма льготы
			myXML.WriteStartElement("af:exemptionForm")
			
			myXML.WriteStartElement("af:amount")
			myXML.WriteString(foundRows(16))
			myXML.WriteEndElement()
			
			If Len(foundRows(17)) > 0 Then
				myXML.WriteStartElement("af:measuryCode")
				myXML.WriteString(foundRows(17))
				myXML.WriteEndElement()
			ElseIf Len(foundRows(18)) > 0 Then
				myXML.WriteStartElement("af:OKEICode")
				myXML.WriteString(foundRows(18))
				myXML.WriteEndElement()
			End If
			
			myXML.WriteStartElement("af:monetization")
			myXML.WriteString(foundRows(19))
			myXML.WriteEndElement()
			
			XMLWriteElement(myXML, "af:comment", foundRows(20))
			
			myXML.WriteStartElement("af:equivalentAmount")
			myXML.WriteString(foundRows(21))
			myXML.WriteEndElement()
			
			myXML.WriteEndElement()
		ElseIf Len(foundRows(22)) > 0 Then
			' Форма услуги
			myXML.WriteStartElement("af:serviceForm")
			
			myXML.WriteStartElement("af:amount")
			myXML.WriteString(foundRows(22))
			myXML.WriteEndElement()
			
			If Len(foundRows(23)) > 0 Then
				myXML.WriteStartElement("af:measuryCode")
				myXML.WriteString(foundRows(23))
				myXML.WriteEndElement()
			ElseIf Len(foundRows(24)) > 0 Then
				myXML.WriteStartElement("af:OKEICode")
				myXML.WriteString(foundRows(24))
				myXML.WriteEndElement()
			End If
			
			XMLWriteElement(myXML, "af:content", foundRows(25))
			
			XMLWriteElement(myXML, "af:comment", foundRows(26))
			
			myXML.WriteStartElement("af:equivalentAmount")
			myXML.WriteString(foundRows(27))
			myXML.WriteEndElement()
			
			myXML.WriteEndElement()
		End If
		
		myXML.WriteEndElement()
		
		' Дата и время последних изменений элемента
		myXML.WriteStartElement("pac:lastChanging")
		' Local time with second precision and no offset; the T is not a format specifier, so it
		' is copied literally between date and time.
		myXML.WriteString(DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss"))
		myXML.WriteEndElement()
		
		' Closes an element the caller opened before calling, not one opened in this routine.
		myXML.WriteEndElement()
	End Sub
	
	Public Sub AddIdentityDoc(ByVal myXML As XmlTextWriter, ByVal foundRows As DataRow)
		' Column 10 holds the name of the document element itself, which becomes the wrapper for
		' Series, Number, IssueDate and Issuer; an empty column 10 skips the whole identity
		' document.
		If Len(foundRows(10)) > 0 Then
			myXML.WriteStartElement("prsn:IdentityDoc")
			
			myXML.WriteStartElement(foundRows(10))
				
			myXML.WriteStartElement("egisso:Series")
			myXML.WriteString(foundRows(11))
			myXML.WriteEndElement()
			
			myXML.WriteStartElement("egisso:Number")
			myXML.WriteString(foundRows(12))
			myXML.WriteEndElement()
			
			myXML.WriteStartElement("egisso:IssueDate")
			myXML.WriteString(foundRows(13))
			myXML.WriteEndElement()
			
			myXML.WriteStartElement("egisso:Issuer")
			myXML.WriteString(foundRows(14))
			myXML.WriteEndElement()
			
			' Closes the element named by column 10 first, then prsn:IdentityDoc.
			myXML.WriteEndElement()
			
			myXML.WriteEndElement()
		End If
	End Sub
End Module
