' Collects the .NET types that hardware scripts may use, hands them to a ClearScript engine, and
' renders them as declarations for the Monaco editor. AddClass puts types into shared lists.
' ResolveTypes then reflects each registered class, storing its fields, methods and properties,
' and adds enums found in method signatures to the enum list. AddScriptObjectsToEngine and
' GetDefinitions both read these lists, so they see enums and members only after ResolveTypes has
' run, which AddHardwareScriptTypes arranges. GetDefinitions emits JavaScript that passes an array
' of quoted lines, joined by newlines, to addExtraLib.
Imports System.Reflection
Imports System.Text
Imports GaldeLio.Common
Imports GaldeLio.Common.Logging
Imports Microsoft.ClearScript
Imports Namotion.Reflection

Public Class HWScriptingHelper2
    Public Const MAX_COMMENT_LEN As Integer = 256
    Public Const COMMENT_PREFIX As String = "/** "
    Public Const COMMENT_SUFFIX As String = "*/ "
    ''' <summary>
    ''' 249 is 256 less the four characters of COMMENT_PREFIX and the three of COMMENT_SUFFIX; every
    ''' summary is cut to this length before it is wrapped.
    ''' </summary>
    Public Const MAX_COMMENT_CONTENT_LEN As Integer = 249

    Private Shared _associatedTypes As New List(Of ScriptObjectInfo2)
    ''' <summary>
    ''' Enums exposed to scripts under their own type name, filled from method signatures during
    ''' ResolveTypes and kept once per type.
    ''' </summary>
    Private Shared _enums As New List(Of ScriptObjectInfo2)
    ''' <summary>
    ''' Registered classes in registration order; these shared lists are never cleared.
    ''' </summary>
    Private Shared _classes As New List(Of ScriptObjectInfo2)

    ''' <summary>
    ''' Returns the live list, so changes made by the caller affect later engine setup and
    ''' definition output.
    ''' </summary>
    Public Shared Function GetClasses() As List(Of ScriptObjectInfo2)
        Return _classes
    End Function

    ''' <summary>
    ''' The True flags mark types that scripts reach through a created instance rather than as a
    ''' host type. A second call skips types already registered but resolves every class again,
    ''' appending its members a second time.
    ''' </summary>
    Public Shared Sub AddHardwareScriptTypes()
        AddClass("Debug", GetType(ScriptDebugObject), True, False)
        AddClass("Enumerable", GetType(Enumerable), False, False)
        AddClass("Math", GetType(Math), False, False)
        AddClass("Random", GetType(Random), True, False)
        AddClass("Int32", GetType(Integer), False, False)
        AddClass("Double", GetType(Double), False, False)
        AddClass("DateTime", GetType(DateTime), False, False)
        AddClass("Convert", GetType(Convert), False, False)
        AddClass("TimeSpan", GetType(TimeSpan), False, False)
        AddClass("String", GetType(String), False, False)
        AddClass("HWHttpResponse", GetType(HWHttpResponse), False, False)
        AddClass("Context", GetType(HWStateChange), False, False)
        AddClass("Hardware", GetType(HardwareScriptObject), True, False)
        AddClass("Helper", GetType(HelperScriptObject), True, False)
        ResolveTypes()
    End Sub

    Public Shared Sub AddScriptObjectsToEngine(ByVal engine As IScriptEngine)
        If engine Is Nothing Then
            Throw New ArgumentNullException("engine")
        End If

        For Each item In _classes
            ' Context is left out here, so this method neither creates nor registers its type.
            If item.Name <> "Context" Then
                If item.PassInstanceToEngine Then
                    ' Needs a public parameterless constructor and creates a new instance per
                    ' call, exposed under the registered name so scripts call its instance methods
                    ' as Name.Method.
                    Dim instance As Object = Activator.CreateInstance(item.ObjectOrEnumType)

                    engine.AddHostObject(item.Name, instance)
                Else
                    engine.AddHostType(item.Name, item.ObjectOrEnumType)
                End If
            End If
        Next

        ' Enums come from ResolveTypes, so an engine set up before it runs gets none of them.
        For Each item In _enums
            engine.AddHostType(item.Name, item.ObjectOrEnumType)
        Next
    End Sub

    ''' <summary>
    ''' Duplicates are found by type only: with force False a second name for a registered type is
    ''' ignored, while force True always appends, which allows one type under several names.
    ''' </summary>
    Public Shared Sub AddClass(ByVal name As String, ByVal type As Type, ByVal instanceIsPassedToEngine As Boolean, ByVal force As Boolean)
        If force = False Then
            If _classes.Where(Function(it) it.ObjectOrEnumType.Equals(type)).FirstOrDefault Is Nothing Then
                ' Add
                _classes.Add(New ScriptObjectInfo2(name, type, instanceIsPassedToEngine))
            End If
        Else
            ' Add
            _classes.Add(New ScriptObjectInfo2(name, type, instanceIsPassedToEngine))
        End If
    End Sub

    ''' <summary>
    ''' For a repeated type the first name given is kept.
    ''' </summary>
    Public Shared Sub AddEnum(ByVal name As String, ByVal type As Type)
        If _enums.Where(Function(it) it.ObjectOrEnumType.Equals(type)).FirstOrDefault Is Nothing Then
            ' Add
            _enums.Add(New ScriptObjectInfo2(name, type, False))
        End If
    End Sub

    Public Shared Sub ResolveTypes()
        For Each item In _classes
            GetMembers(item)
        Next
    End Sub

    ''' <summary>
    ''' The name argument is used only for non-enum types.
    ''' </summary>
    Private Shared Sub AddAssociatedType(ByVal name As String, ByVal type As Type)
        If type.IsEnum = True Then
            ' Scripts name an enum by its type, as in HardwareLineStateEnum.Set.
            AddEnum(type.Name, type)
        Else
            If _associatedTypes.Where(Function(it) it.ObjectOrEnumType.Equals(type)).FirstOrDefault Is Nothing Then
                ' Add
                _associatedTypes.Add(New ScriptObjectInfo2(name, type, False))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reflects the public members of the type. Operator methods (op_ names) are left out, and
    ''' constructors and events fall to Case Else and are dropped; property accessors stay in
    ''' Methods, where GetClassDefinition renames or drops them.
    ''' </summary>
    Private Shared Sub GetMembers(ByRef item As ScriptObjectInfo2)
        Dim members As MemberInfo() = item.ObjectOrEnumType.GetMembers
        For Each mi In members
            If Not mi.Name.StartsWith("op_") Then
                Select Case mi.MemberType
                    Case MemberTypes.Property
                        ' skip property because we have another loop for this purpose below
                        Continue For
                    Case MemberTypes.Field
                        ' Instance fields are collected too, but GetClassDefinition writes only
                        ' constants and static fields.
                        item.Fields.Add(DirectCast(mi, FieldInfo))
                        Continue For
                    Case MemberTypes.Method
                        ' add
                    Case Else
                        Continue For
                End Select

                Dim method As MethodInfo = DirectCast(mi, MethodInfo)

                ' Each parameter type is registered, so an enum used only as a parameter still
                ' becomes a host type and a declare const block.
                For Each param As ParameterInfo In method.GetParameters
                    AddAssociatedType(param.ParameterType.Name, param.ParameterType)
                Next

                AddAssociatedType(method.ReturnType.Name, method.ReturnType)

                item.Methods.Add(method)
            End If
        Next
        ' Appended once after the loop; the get_ and set_ methods of these properties are already
        ' in Methods.
        Dim props As PropertyInfo() = item.ObjectOrEnumType.GetProperties
        item.Properties.AddRange(props)
    End Sub

    ''' <summary>
    ''' Enums are written before classes. Each element is a quoted JavaScript string with a trailing
    ''' comma, or only whitespace, so the whole list forms one addExtraLib call.
    ''' </summary>
    Public Shared Function GetDefinitions() As List(Of String)
        Dim definitions As New List(Of String)

        definitions.Add("monaco.languages.typescript.javascriptDefaults.addExtraLib([")

        For Each item In _enums
            definitions.Add(GetEnumDefinition(item))
        Next

        For Each item In _classes
            definitions.AddRange(GetClassDefinition(item))
        Next

        definitions.Add("].join('\n'));")

        ' Writing the copy on disk is best effort: any failure is swallowed, and the returned list
        ' is the same either way.
        Try
            IO.File.WriteAllText("C:\Temp\MyriadMonacoTypes.txt", Join(definitions.ToArray, vbLf))
        Catch ex As Exception

        End Try

        Return definitions
    End Function

    ''' <summary>
    ''' Each declaration becomes its own quoted string ending in a comma. A member's summary comes
    ''' before it as a separate quoted string, which is empty when there is no summary.
    ''' </summary>
    Private Shared Function GetClassDefinition(ByVal item As ScriptObjectInfo2) As List(Of String)
        Dim definitions As New List(Of String)
        Dim xmlComment As String = GetXmlComment(item.ObjectOrEnumType)

        definitions.Add("")
        ' For a class with no summary named Debug this yields ' declare class Debug {', and the
        ' closing brace line is added after all members.
        definitions.Add(String.Format("' declare class {0}{1} {{',",
                                      xmlComment,
                                      item.Name))

        For Each f In item.Fields
            If f.IsLiteral Then
                ' We use static get here because compiled constants will be inlined into the code when the script is compiled
                definitions.Add(vbLf)
                ' Constants print their raw value with the invariant culture, so 2.5 stays 2.5
                ' rather than 2,5 under other cultures.
                definitions.Add(vbTab & String.Format(Globalization.CultureInfo.InvariantCulture, "'{0}',{1}{2}'static readonly {3} = {4}',", GetXmlComment(f, item), vbLf, vbTab, f.Name, f.GetRawConstantValue))
            ElseIf f.IsStatic Then
                definitions.Add(vbLf)
                definitions.Add(vbTab & String.Format("'{0}',{1}{2}'static {3} : {4}',", GetXmlComment(f, item), vbLf, vbTab, f.Name, f.FieldType.Name))
            End If
        Next

        For Each p In item.Properties
            definitions.Add("")
            Dim additionalSpacer As String = ""

            ' Only Context declares its properties directly, all as static; for other classes,
            ' properties appear through their get_ accessors below.
            If item.Name = "Context" Then
                additionalSpacer = " static "
                ' For an Integer property named Count this produces ' static Count  : bigint',
                ' because GetParameterComment with no name returns only the type part.
                definitions.Add(vbTab & String.Format("'{0}',{1}{2}'{3}{4} ", GetXmlComment(p), vbLf, vbTab, additionalSpacer, p.Name) & GetParameterComment(Nothing, p.PropertyType) & "',")
            End If
        Next

        For Each m In item.Methods
            Dim methodName As String = m.Name
            Dim returnString As String = ""
            Dim isAccessorMethod As Boolean = False

            ' A getter is declared under its property's name; with no parameters it later loses
            ' its () and reads like a typed property. Setters are dropped.
            If m.Name.StartsWith("get_") Then
                methodName = methodName.Substring("get_".Length)
                isAccessorMethod = True
            ElseIf m.Name.StartsWith("set_") Then
                Continue For
            End If

            ' Context already declared its properties above, so their getters are skipped here to
            ' avoid a second declaration.
            If item.Name = "Context" Then
                Dim propertyFound As PropertyInfo = item.Properties.Where(Function(p) p.Name = methodName).FirstOrDefault

                If propertyFound IsNot Nothing Then
                    Continue For
                End If
            End If

            Dim memberDefinition As String = ""

            ' Classes passed as instances are host objects, so every method, instance or not, is
            ' declared static to match calls of the form Name.Method.
            If item.PassInstanceToEngine Then
                memberDefinition &= vbLf
                memberDefinition &= vbTab & String.Format("'{0}',{1}{2}'static {3}", GetXmlComment(m, item), vbLf, vbTab, methodName)
            Else
                If m.IsStatic Then
                    memberDefinition &= vbLf
                    memberDefinition &= vbTab & String.Format("'{0}',{1}{2}'static {3}", GetXmlComment(m, item), vbLf, vbTab, methodName)
                Else
                    memberDefinition &= vbLf
                    memberDefinition &= vbTab & String.Format("'{0}',{1}{2}' {3}", GetXmlComment(m, item), vbLf, vbTab, methodName)
                End If
            End If

            ' Example: get_Level returning Integer gives 'static Level : bigint', while Reset()
            ' with no result gives 'static Reset() ', .
            If m.GetParameters.Count = 0 Then
                If isAccessorMethod = False Then
                    returnString &= "() "
                End If
            Else
                returnString &= "("

                ' Parameters are joined by commas without spaces; a parameter of a non-primitive
                ' type carries its summary comment before its name.
                returnString &= Join(m.GetParameters.Select(Function(p) GetParameterComment(p.Name, p.ParameterType)).ToArray, ",")

                returnString &= ") "
            End If

            If m.ReturnType.Equals(GetType(Void)) = False Then
                returnString &= GetParameterComment(Nothing, m.ReturnType) & "',"
            Else
                returnString &= "', "
            End If

            definitions.Add(memberDefinition & returnString)
        Next
        definitions.Add("'}',")

        Return definitions
    End Function

    ''' <summary>
    ''' Builds one string of several quoted lines joined by line feeds, which declares a const
    ''' object whose members are typed bigint.
    ''' </summary>
    Private Shared Function GetEnumDefinition(ByVal item As ScriptObjectInfo2) As String
        Dim definitions As New List(Of String)
        Dim xmlComment As String = GetXmlComment(item.ObjectOrEnumType)

        definitions.Add(String.Format("'declare const {0}{1} = {{',",
                                      xmlComment,
                                      item.Name))

        Dim enumValues As Array = [Enum].GetValues(item.ObjectOrEnumType)

        ' Only literal fields are the named members; the non-literal instance field that holds an
        ' enum's value is left out.
        Dim enumMembers As FieldInfo() = item.ObjectOrEnumType.GetFields.Where(Function(f) (f.Attributes And FieldAttributes.Literal) > 0).ToArray

        For i As Integer = 0 To enumMembers.Length - 1
            Dim enumMember As FieldInfo = enumMembers(i)

            Dim enumComment As String = GetEnumComment(enumMember)
            Dim enumName As String = enumMember.Name
            ' The member is matched to its value by the value its field holds, so members that
            ' share a value each find it.
            Dim enumValue As Integer = CInt(enumValues.Cast(Of Object).
                Where(Function(v) v.Equals(enumMember.GetValue(Nothing))).
                First)

            ' A member Set with value 1 and no summary gives a tab followed by Set:bigint=1 inside
            ' quotes. The CInt above throws OverflowException for values outside the Int32 range,
            ' such as large members of an Int64-based enum.
            definitions.Add(String.Format("'{0}{1}{2}:bigint={3}',",
                                          vbTab,
                                          enumComment,
                                          enumName,
                                          enumValue.ToInvariantString))
        Next

        definitions.Add("'}',")

        Return Join(definitions.ToArray, Chr(10))
    End Function

    ''' <summary>
    ''' Returns an optional summary comment, then the name if there is one, then ' : type'. Passing
    ''' Nothing as the name leaves only the type part, which is how return and property types are
    ''' written.
    ''' </summary>
    Private Shared Function GetParameterComment(ByVal name As String, ByVal paramType As Type) As String
        Dim description As String = ""
        Dim pieces As New StringBuilder

        pieces.Append(name & "")

        pieces.Append(String.Format(" : {0}", ResolveTypeName(paramType)))

        If paramType.IsArray = True Then
            pieces.Append("[]")
        End If


        ' Primitive types such as Integer, Double and Boolean, and Object itself, get no summary;
        ' String, DateTime and other non-primitive types look theirs up.
        If paramType.IsPrimitive = False AndAlso paramType.Equals(GetType(Object)) = False Then
            ' Expand comments for complex types
            description = paramType.GetXmlDocsSummary

            If description.Length > MAX_COMMENT_CONTENT_LEN Then
                description = Left(description, MAX_COMMENT_CONTENT_LEN)
            End If

            ' Any non-empty summary compares greater than the empty string; an empty one leaves
            ' description empty, so nothing is prefixed.
            If description > "" Then
                ' Single quotes are stripped because each line is emitted inside a single-quoted
                ' JavaScript string, where a quote would end the literal early.
                description = description.Replace("'", "")

                description = " /** " & description & "*/  "
            End If
        End If

        Return description & pieces.ToString
    End Function

    ''' <summary>
    ''' Floating types map to number, the integer types Byte through Int64 to bigint, and enums to
    ''' their own names, which match their declare const blocks.
    ''' </summary>
    Public Shared Function ResolveTypeName(ByVal type As Type) As String
        Dim typeName As String

        If type.Equals(GetType(Single)) Then
            typeName = "number"
        ElseIf type.Equals(GetType(Double)) Then
            typeName = "number"
        ElseIf type.Equals(GetType(Byte)) Then
            typeName = "bigint"
        ElseIf type.Equals(GetType(Int16)) Then
            typeName = "bigint"
        ElseIf type.Equals(GetType(Int32)) Then
            typeName = "bigint"
        ElseIf type.Equals(GetType(Int64)) Then
            typeName = "bigint"
        ElseIf type.Equals(GetType(String)) Then
            typeName = "string"
        ElseIf type.IsEnum = True Then
            typeName = type.Name
        ElseIf type.Equals(GetType(Boolean)) Then
            typeName = "boolean"
        ElseIf type.Equals(GetType(DateTime)) Then
            typeName = "DateTime"
        ElseIf type.Equals(GetType(HWHttpResponse)) Then
            typeName = "HWHttpResponse"
        ElseIf type.Equals(GetType(TimeSpan)) Then
            typeName = "TimeSpan"
        ElseIf type.Name.Contains("`") Then
            ' Type contains complex generics declaration. We will not try to parse it.
            typeName = "any"
        Else
            ' Every remaining type keeps its .NET name, so for example Decimal stays Decimal.
            typeName = type.Name
        End If

        Return typeName
    End Function

    ''' <summary>
    ''' Applies the same trimming and wrapping as the other summary helpers to one enum member; an
    ''' empty result leaves the member's line without a comment.
    ''' </summary>
    Private Shared Function GetEnumComment(ByVal info As FieldInfo) As String
        Dim description As String = info.GetXmlDocsSummary

        If description.Length > MAX_COMMENT_CONTENT_LEN Then
            description = Left(description, MAX_COMMENT_CONTENT_LEN)
        End If

        If description > "" Then
            description = description.Replace("'", "")

            description = " /** " & description & "*/  "
        End If

        Return description
    End Function

    Friend Shared Function GetXmlComment(ByVal type As Type) As String
        ' maybe we should include further meta data
        ' returns {Name} - {Description}
        Dim description As String = type.GetXmlDocsSummary

        If description.Length > MAX_COMMENT_CONTENT_LEN Then
            description = Left(description, MAX_COMMENT_CONTENT_LEN)
        End If

        If description > "" Then
            description = description.Replace("'", "")

            description = " /** " & description & "*/  "
        End If

        Return description
    End Function

    ''' <summary>
    ''' Unlike the Type version, accessors that lack a summary borrow their property's, and methods
    ''' get a Returns line.
    ''' </summary>
    Friend Shared Function GetXmlComment(ByVal MemberInfo As MemberInfo, ByVal item As ScriptObjectInfo2) As String
        ' maybe we should include further meta data
        ' returns {Name} - {Description}
        Dim description As String = MemberInfo.GetXmlDocsSummary

        If String.IsNullOrWhiteSpace(description) = True Then
            ' Accessor methods: since they reside in properties, we can use the property's comment
            Dim itsMethod = TryCast(MemberInfo, MethodInfo)

            If itsMethod IsNot Nothing AndAlso itsMethod.IsSpecialName = True Then
                ' The property is looked up by the stripped name, such as Level from get_Level,
                ' among this class's properties only.
                Dim propertyName As String = itsMethod.Name.Replace("get_", "").Replace("set_", "")
                Dim itsProperty As PropertyInfo = item.Properties.Where(Function(p) p.Name = propertyName).FirstOrDefault

                If itsProperty IsNot Nothing Then
                    description = itsProperty.GetXmlDocsSummary
                End If
            End If
        End If

        If description > "" Then
            If MemberInfo.MemberType = MemberTypes.Method Then
                ' Include return type specifier in tooltip
                Dim itsMethod As MethodInfo = DirectCast(MemberInfo, MethodInfo)

                If itsMethod.ReturnType.Equals(GetType(Void)) = False Then
                    ' VB does not process escapes, so the text \r\n is emitted as written and
                    ' becomes a line break only when the JavaScript string is parsed.
                    description &= String.Format("\r\nReturns: {0}",
                                                 ResolveTypeName(itsMethod.ReturnType))
                End If
            End If

            ' The limit applies after the Returns line is added. A 245-character summary with
            ' "\r\nReturns: bigint" is 264 long and is cut to 249, keeping only the literal \r\n
            ' of the suffix.
            If description.Length > MAX_COMMENT_CONTENT_LEN Then
                description = Left(description, MAX_COMMENT_CONTENT_LEN)
            End If

            description = description.Replace("'", "")

            description = " /** " & description & "*/  "
        End If

        Return description
    End Function

    ''' <summary>
    ''' Used for the properties that Context declares directly.
    ''' </summary>
    Friend Shared Function GetXmlComment(ByVal propertyInfo As PropertyInfo) As String
        ' maybe we should include further meta data
        ' returns {Name} - {Description}
        Dim description As String = propertyInfo.GetXmlDocsSummary

        If description.Length > MAX_COMMENT_CONTENT_LEN Then
            description = Left(description, MAX_COMMENT_CONTENT_LEN)
        End If

        If description > "" Then
            description = description.Replace("'", "")

            description = " /** " & description & "*/  "
        End If

        Return description
    End Function

    ''' <summary>
    ''' Describes one exposed type: its script name, its .NET type, whether the engine gets an
    ''' instance, and the members GetMembers collected.
    ''' </summary>
    <DebuggerDisplay("{Name}")>
    Public Class ScriptObjectInfo2
        Public Property Name As String
        Public Property ObjectOrEnumType() As Type
        ''' <summary>
        ''' Only AddClass can set this to True; AddEnum and AddAssociatedType always pass False.
        ''' </summary>
        Public Property PassInstanceToEngine() As Boolean

        Public Property Fields() As New List(Of FieldInfo)
        Public Property Enums() As New List(Of MemberInfo)
        Public Property Properties() As New List(Of PropertyInfo)
        Public Property Methods() As New List(Of MethodInfo)

        ''' <summary>
        ''' The member lists start empty and are filled only by GetMembers.
        ''' </summary>
        Sub New(ByVal name As String, ByVal itsType As Type, ByVal passInstance As Boolean)
            Me.Name = name
            Me.ObjectOrEnumType = itsType
            Me.PassInstanceToEngine = passInstance
        End Sub
    End Class
End Class
