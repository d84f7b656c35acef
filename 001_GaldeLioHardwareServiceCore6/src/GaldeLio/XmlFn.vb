' XML helpers for reading and writing settings and values. The readers take a direct child element
' or an XPath match and convert its text to a string, enum, TimeSpan, Guid or another value type.
' When the input is missing or the conversion fails, they return the caller's default instead of
' throwing. The writers build elements from typed values and return Nothing for blank strings, so
' optional values can be skipped. The remaining helpers find or create child elements, match
' children by local name across namespaces, and read an element's inner markup.
Imports GaldeLio.HardwareServiceCore6
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace Global.GaldeLio
Module XmlFn

#Region "XML reading"

    ''' <summary>
    ''' Only a direct child whose full XName (namespace included) matches is used. Its Value joins
    ''' all descendant text, so &lt;a&gt;&lt;b&gt;x&lt;/b&gt;&lt;/a&gt; with "b" gives "x". An empty
    ''' child gives "" rather than the default.
    ''' </summary>
    Public Function ReadXmlValue(ByVal parent As XElement,
    ByVal valueName As XName, ByVal defaultValue As String) As String
        If parent Is Nothing Then Return defaultValue
        Try
            Dim node As XElement = parent.Element(valueName)
            If node Is Nothing Then Return defaultValue
            Return node.Value
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Branches on T at run time. Enums go through case-insensitive Enum.TryParse, TimeSpan and
    ''' Guid through their TypeDescriptor converters, and everything else through CTypeDynamic with
    ''' VB conversion rules. Any exception, such as "abc" for an Integer, yields the default.
    ''' </summary>
    Public Function ReadXmlValue(Of T As Structure)(ByVal parent As XElement,
    ByVal valueName As XName, ByVal defaultValue As T) As T
        If parent Is Nothing Then Return defaultValue
        Try
            Dim node As XElement = parent.Element(valueName)
            If node Is Nothing Then Return defaultValue
            If GetType(T).IsEnum Then
                ' A failed TryParse leaves t1 unused and returns the default. Numeric strings
                ' parse even when they match no named member.
                Dim t1 As T = Nothing
                If [Enum].TryParse(node.Value, True, t1) Then Return t1
                Return defaultValue
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(node.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(node.Value), T)
            ElseIf GetType(T) Is GetType(Integer) Then
                ' A blank value is written back into the element as "0", so this returns 0 rather
                ' than the default and the caller's XML now holds 0.
                If String.IsNullOrWhiteSpace(node.Value) Then node.Value = "0"
                Return CTypeDynamic(Of T)(node.Value)
            Else
                Return CTypeDynamic(Of T)(node.Value)

            End If
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

#Region "XDocument ReadSettingFromXml"
    ''' <summary>
    ''' settingPath is an XPath evaluated from the root element, and the first match wins. For
    ''' &lt;settings&gt;&lt;port&gt;80&lt;/port&gt;&lt;/settings&gt;, "port" gives 80. Unlike the
    ''' XElement overload, a blank Integer makes CTypeDynamic throw here, which yields the default.
    ''' An invalid path or a missing root is also caught and returns the default.
    ''' </summary>
    Public Function ReadSettingFromXml(Of T As Structure)(ByVal settingsXml As XDocument, ByVal settingPath As String, ByVal defaultValue As T) As T

        If settingsXml Is Nothing Then Return defaultValue

        Try

            Dim node As XElement = settingsXml.Root.XPathSelectElement(settingPath)
            If node Is Nothing Then Return defaultValue
            If GetType(T).IsEnum Then
                Dim t1 As T = Nothing
                If [Enum].TryParse(node.Value, True, t1) Then Return t1
                Return defaultValue
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(node.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(node.Value), T)
            Else
                Return CTypeDynamic(Of T)(node.Value)
            End If

        Catch ex As Exception
            Return defaultValue
        End Try

    End Function

    ''' <summary>
    ''' A missing node, a null document or an XPath error returns the default. An existing empty
    ''' element returns "".
    ''' </summary>
    Public Function ReadSettingFromXml(ByVal settingsXml As XDocument, ByVal settingPath As String, ByVal defaultValue As String) As String

        If settingsXml Is Nothing Then Return defaultValue

        Try

            Dim node As XElement = settingsXml.Root.XPathSelectElement(settingPath)
            If node Is Nothing Then Return defaultValue
            Return CTypeDynamic(Of String)(node.Value)

        Catch ex As Exception
            Return defaultValue
        End Try
    End Function
#End Region


#Region "XElement ReadSettingFromXml"
    ''' <summary>
    ''' The path is evaluated relative to the given element itself, not a document root. Blank
    ''' Integer values get the same write-back of "0" as ReadXmlValue.
    ''' </summary>
    Public Function ReadSettingFromXml(Of T As Structure)(ByVal settingsXml As XElement, ByVal settingPath As String, ByVal defaultValue As T) As T

        If settingsXml Is Nothing Then Return defaultValue

        Try

            Dim node As XElement = settingsXml.XPathSelectElement(settingPath)
            If node Is Nothing Then Return defaultValue
            If GetType(T).IsEnum Then
                Dim t1 As T = Nothing
                If [Enum].TryParse(node.Value, True, t1) Then Return t1
                Return defaultValue
            ElseIf GetType(T) Is GetType(TimeSpan) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(node.Value), T)
            ElseIf GetType(T) Is GetType(Guid) Then
                Return CType(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(node.Value), T)
            ElseIf GetType(T) Is GetType(Integer) Then
                If String.IsNullOrWhiteSpace(node.Value) Then node.Value = "0"
                Return CTypeDynamic(Of T)(node.Value)
            Else
                Return CTypeDynamic(Of T)(node.Value)
            End If

        Catch ex As Exception
            Return defaultValue
        End Try

    End Function

    ''' <summary>
    ''' Same as the typed form but returns the element text unconverted. An empty element gives "",
    ''' not the default.
    ''' </summary>
    Public Function ReadSettingFromXml(ByVal settingsXml As XElement, ByVal settingPath As String, ByVal defaultValue As String) As String

        If settingsXml Is Nothing Then Return defaultValue

        Try

            Dim node As XElement = settingsXml.XPathSelectElement(settingPath)
            If node Is Nothing Then Return defaultValue
            Return CTypeDynamic(Of String)(node.Value)

        Catch ex As Exception
            Return defaultValue
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Gets the element with the given name from the given source element, adds it if it did not exist.
    ''' </summary>
    Public Function GetOrCreateElement(ByVal source As XElement, ByVal nodeName As XName) As XElement
        ' Matches by full XName and takes the first direct child. When none exists, an empty
        ' element is appended at the end of source, so repeated calls return that same element.
        If source Is Nothing Then Return Nothing

        Dim element As XElement = source.Elements(nodeName).FirstOrDefault()
        If element Is Nothing Then
            element = New XElement(nodeName)
            source.Add(element)
        End If

        Return element
    End Function


    ''' <summary>
    ''' Gathers the children of every container in source and keeps those whose local name matches,
    ''' whatever their namespace. The query is lazy and runs when enumerated.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ElementsAnyNs(Of T As XContainer)(ByVal source As IEnumerable(Of T), ByVal localName As String) As IEnumerable(Of XElement)
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ElementAnyNs(Of T As XContainer)(ByVal source As IEnumerable(Of T), ByVal localName As String) As XElement
        ' Returns the first such child across all containers in sequence order, or Nothing.
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName).FirstOrDefault()
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ElementsAnyNs(ByVal source As XElement, ByVal localName As String) As IEnumerable(Of XElement)
        ' Single-element form, filtering the children of one element by local name only.
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ElementAnyNs(ByVal source As XElement, ByVal localName As String) As XElement
        Return source.Elements.Where(Function(e) e.Name.LocalName = localName).FirstOrDefault()
    End Function

#End Region

#Region "XElement WriteXmlValue"
    ''' <summary>
    ''' Returns a new XElement with the given name and value, or Nothing if anything isn't specified.
    ''' </summary>
    Public Function ToXElement(ByVal value As Boolean, ByVal nodeName As XName) As XElement
        ' The Boolean and numeric overloads below share this check. XElement formats the value
        ' with XML rules, for example True becomes "true", so it reads back through CTypeDynamic.
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function


    Public Function ToXElement(ByVal value As Integer, ByVal nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function


    Public Function ToXElement(ByVal value As Decimal, ByVal nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function

    Public Function ToXElement(ByVal value As Short, ByVal nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function


    Public Function ToXElement(ByVal value As Single, ByVal nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function


    Public Function ToXElement(ByVal value As Double, ByVal nodeName As XName) As XElement
        If nodeName Is Nothing OrElse String.IsNullOrWhiteSpace(nodeName.LocalName) Then Return Nothing
        Return New XElement(nodeName, value)
    End Function
    Public Function ToXElement(ByVal value As TimeSpan, ByVal nodeName As XName) As XElement
        If nodeName Is Nothing Then Return Nothing
        ' The "c" format writes, for example, 1 hour 30 minutes as "01:30:00", which the TimeSpan
        ' branch of the readers parses back.
        Return New XElement(nodeName, value.ToString("c"))
    End Function
    Public Function ToXElement(ByVal value As Date, ByVal nodeName As XName) As XElement
        ' Comparing with Nothing tests for the default Date, so an unset date produces no element.
        ' Other dates are written in XML form as UTC.
        If value = Nothing Then Return Nothing
        Return New XElement(nodeName, Xml.XmlConvert.ToString(value, Xml.XmlDateTimeSerializationMode.Utc))
    End Function

    ''' <summary>
    ''' Keeps every character except control characters, apart from CR and LF. Tab is a control
    ''' character and is dropped, so "a", tab, "b", CR, LF becomes "ab" followed by CR and LF. Null
    ''' or whitespace-only input gives "".
    ''' </summary>
    Function StripUnicodeCharacters(inputValue As String) As String
        If String.IsNullOrWhiteSpace(inputValue) Then
            Return ""
        End If

        Return New String(inputValue.Where(
                Function(c)
                    Return c = vbCr OrElse
                           c = vbLf OrElse
                           Not Char.IsControl(c)
                End Function).ToArray())
    End Function


    ''' <summary>
    ''' Returns a new XElement with the given name and value, or Nothing if anything isn't specified.
    ''' </summary>
    Public Function ToXElement(ByVal value As String, ByVal nodeName As XName) As XElement
        ' Returning Nothing lets callers pass the result straight to XElement.Add, which ignores
        ' Nothing, so blank values produce no element.
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        value = StripUnicodeCharacters(value)
        Return New XElement(nodeName, value)
    End Function

    ''' <summary>
    ''' Returns a new XElement with the given name, attributes, and value, or Nothing if anything isn't specified.
    ''' </summary>
    Public Function ToXElement(ByVal value As String, _
                               ByVal nodeName As XName, _
                               ByVal ParamArray attributes() As XAttribute) As XElement
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        value = StripUnicodeCharacters(value)
        Dim x As XElement = New XElement(nodeName, value)
        ' The new element has no attributes yet, so the supplied ones become its only attributes.
        x.ReplaceAttributes(attributes)
        Return x
    End Function

    ''' <summary>
    ''' Returns a new XElement with the given name and value, or Nothing if anything isn't specified.
    ''' </summary>
    Public Function ToXElementCData(ByVal value As String, ByVal nodeName As XName) As XElement
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        value = StripUnicodeCharacters(value)
        ' Wrapping in XCData writes characters such as < and & raw inside a CDATA section instead
        ' of escaping them.
        Return New XElement(nodeName, New XCData(value))
    End Function

    ''' <summary>
    ''' Returns a new XElement with the given name, attributes, and value, or Nothing if anything isn't specified.
    ''' </summary>
    Public Function ToXElementCData(ByVal value As String, _
                               ByVal nodeName As XName, _
                               ByVal ParamArray attributes() As XAttribute) As XElement
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        value = StripUnicodeCharacters(value)
        Dim x As XElement = New XElement(nodeName, New XCData(value))
        x.ReplaceAttributes(attributes)
        Return x
    End Function

    Public Function ToXElement(ByVal value As [Enum], ByVal nodeName As XName) As XElement
        ' Writes the member name, which the enum branch of the readers parses back
        ' case-insensitively.
        Return New XElement(nodeName, value.ToString)
    End Function
#End Region

    <System.Runtime.CompilerServices.Extension()>
    Public Function InnerXML(el As XElement) As String
        Using xr = el.CreateReader()
            ' A fresh reader starts before any node. Moving to content positions it on the element
            ' so ReadInnerXml returns its content markup without its own tags.
            xr.MoveToContent()
            Return xr.ReadInnerXml()
        End Using
    End Function

End Module
End Namespace
