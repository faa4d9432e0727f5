' Holds string keys and values in a case-insensitive dictionary and converts it to and from other
' forms. The Add overloads bring pairs in from query strings, bytes, form and session collections,
' data tables and rows, enum types, lists and objects read by reflection. The To methods send the
' same pairs out as URL strings, HTML, XML, data tables or a populated object. Every incoming pair
' goes through the single Add(Key, Value), so duplicate handling is the same for all sources. The
' reflection Add and ToClass use the same member names as keys, so an object can be flattened into
' the dictionary and mapped back.
Option Compare Text

Imports System.Collections.Specialized
Imports System.Runtime.Serialization

Imports System.Reflection
Imports System.Web
Imports xCore

Namespace xCore
''' <summary>
''' Serializable so instances can cross serialization boundaries; Dispose releases nothing and
''' leaves the entries in place.
''' </summary>
<Serializable()>
Public Class solvodexDictionary
  Inherits Dictionary(Of String, String)
  Implements IDisposable

  ''' <summary>
  ''' Deserialization constructor that the base Dictionary's ISerializable support needs; the base
  ''' class restores the stored comparer, so a deserialized copy stays case-insensitive.
  ''' </summary>
  Protected Sub New(info As SerializationInfo, context As StreamingContext)
    MyBase.New(info, context)
  End Sub

  ''' <summary>
  ''' Selects how reflection reads or writes an object: Fields and Unknown both use public instance
  ''' fields, Properties uses public properties, and any other value makes Add and ToClass throw.
  ''' </summary>
  Public Enum EnumListTypes
    Fields = 0
    Properties = 1
    Unknown = 2
  End Enum

#Region " PATTERNS "

  Public Sub New()
    ' Every constructor passes CurrentCultureIgnoreCase, so "Name" and "NAME" are the same key and
    ' a second Add of either goes to the duplicate handling in Add(Key, Value).
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
  End Sub

  Public Sub New(Key As String, Value As String)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case: .Add(Key, Value)
    Add(Key, Value)
  End Sub

  Public Sub New(Source As String)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case: .Add(ParseQueryString(Source))
    Add(Source)
  End Sub

  ''' <summary>
  ''' The bytes are turned into a string and then parsed as a query string, which is the reverse of
  ''' ToBytes.
  ''' </summary>
  Public Sub New(Source() As Byte)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case: .Add(Source.GetString)
    Add(Source)
  End Sub

  ''' <summary>
  ''' Keys with several values make this throw; bare tokens that have no key become keys with an
  ''' empty value.
  ''' </summary>
  Public Sub New(Source As NameValueCollection)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case: Page.Request.Form
    'Case: System.Web.HttpUtility.ParseQueryString(Source)
    Add(Source, "")
  End Sub

  Public Sub New(Source As DataTable, KeyColumnName As String, ValueColumnName As String)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    Add(Source, KeyColumnName, ValueColumnName)
  End Sub

  Public Sub New(Source As DataView, KeyColumnName As String, ValueColumnName As String)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    Add(Source, KeyColumnName, ValueColumnName)
  End Sub

  Public Sub New(Source As DataRow)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    Add(Source)
  End Sub

  Public Sub New(Source As DataRowView)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    Add(Source)
  End Sub

  ''' <summary>
  ''' The object supplies its own ListType, so the caller does not choose between fields and
  ''' properties.
  ''' </summary>
  Public Sub New(Source As IymwDictionary)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case: clsBase_LowLevel (INSERT or UPDATE)
    Add(CObj(Source), Source.ListType, "")
  End Sub

  Public Sub New(Source As Object, ListType As EnumListTypes)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case: clsBase_LowLevel (INSERT or UPDATE) (via interface)
    Add(Source, ListType, "")
  End Sub

  Public Sub New(Source As List(Of String))
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    'Case:  solvodex_Config.CreateDirectories(New solvodexDictionary( List.. ))
    'This is a special Constructor.
    'It assumes the Content of a List(Of String)
    '  will produce a mini solvodexDictionary where
    '  both the Key and the Value will be the same List Value
    'Every other Constructor above takes a Source Object
    '  that contains an "sub-collection" of Key and Values
    '  and returns a Single solvodexDictionary of these Standard Key and Values...
    '  And not a MINI solvodexDictionary of Single Key Values acting as both the Key and Value
    Add(Source)
  End Sub

  ''' <summary>
  ''' Each session key becomes a key here and its value is stored through Nz.
  ''' </summary>
  Public Sub New(Source As HttpSessionStateBase)
    MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    Add(Source, "")
  End Sub

#End Region

  ''' <summary>
  ''' Builds a new instance through Add, so the copy keeps the case-insensitive comparer instead of
  ''' sharing entries with this one.
  ''' </summary>
  Public Function ToCopy(Remove_EmptyZeroFalse_Values As Boolean) As solvodexDictionary
    Try
      ToCopy = New solvodexDictionary
      'CLONE
      For Each Item As KeyValuePair(Of String, String) In Me
        ' When filtering is on, values that IsEmptyZeroFalse flags are dropped from the copy.
        If Remove_EmptyZeroFalse_Values AndAlso Item.Value.IsEmptyZeroFalse Then Continue For
        ToCopy.Add(Item.Key, Item.Value)
      Next
      'RETURN
      Return ToCopy
    Catch ex As Exception
      Throw Logger.LogException_LogOnly(ex, "")
    End Try
  End Function

#Region " TRANSLATORS "

  ''' <summary>
  ''' Returns a URL Formatted String of Parameters (with Percent Encoding)
  ''' </summary>
  ''' <returns></returns>
  Public Overrides Function ToString() As String
    Return ToString(False)
  End Function

  ''' <summary>
  ''' Returns a URL Formatted String of Parameters (with Percent Encoding)
  ''' </summary>
  ''' <returns></returns>
  Public Overloads Function ToString(Remove_EmptyZeroFalse_Values As Boolean) As String
    ' Keys and values are both URL-encoded, so {"a b": "x&y"} becomes "a+b=x%26y" and a literal &
    ' can't split a pair.
    Dim Output As New List(Of String)
    For Each Item As KeyValuePair(Of String, String) In Me
      If Remove_EmptyZeroFalse_Values AndAlso Item.Value.IsEmptyZeroFalse Then Continue For
      Output.Add(String.Format("{0}={1}", HttpUtility.UrlEncode(Item.Key), HttpUtility.UrlEncode(Item.Value)))
    Next
    ' An empty dictionary gives an empty string.
    Return String.Join("&", Output.ToArray)
  End Function

  Public Function ContainsValue(Item As String) As Boolean
    For Each KVP In Me
      ' Both sides are trimmed and lower-cased, so " Yes" matches a stored "yes"; under Option
      ' Compare Text the = is case-insensitive anyway.
      If KVP.Value.Trim.ToLower = Item.Trim.ToLower Then Return True
    Next
    Return False
  End Function

  ''' <summary>
  ''' Returns a URL Formatted String of Parameters (with Percent Encoding) as a Byte Array
  ''' </summary>
  ''' <returns></returns>
  Public Function ToBytes() As Byte()
    ' Uses ToString(False), so every pair is included; UTF8Encoding.GetBytes writes no byte-order
    ' mark.
    Return New System.Text.UTF8Encoding().GetBytes(Me.ToString)
  End Function

  ''' <summary>
  ''' Returns the Parameter Object as a NameValueCollection
  ''' </summary>
  ''' <returns></returns>
  Public Function ToNameValueCollection() As NameValueCollection
    ' Keys here are unique, so each entry gets one value, and feeding the result back into
    ' Add(NameValueCollection) never meets its multiple-value check.
    ToNameValueCollection = New NameValueCollection
    'CLONE
    For Each Item As KeyValuePair(Of String, String) In Me
      ToNameValueCollection.Add(Item.Key, Item.Value)
    Next
  End Function

  Public Function ToHTML(Optional Format As String = "<b>{0}: </b>{1}<br><br>") As String
    Try
      ToHTML = ""
      For Each KVP In Me
        ' Key and value are HTML-encoded before they are placed in Format, so {0} receives the key
        ' and {1} the value.
        ToHTML &= F(Format, HttpUtility.HtmlEncode(KVP.Key), HttpUtility.HtmlEncode(KVP.Value))
      Next
    Catch ex As Exception
      Throw Logger.LogException_LogOnly(ex, "")
    End Try
  End Function

  Public Function ToSlack() As String
    Try
      ToSlack = ""
      For Each KVP In Me
        ' Builds plain "Key : Value" lines, each ending in CRLF, with no encoding.
        ToSlack = ToSlack & KVP.Key & " : " & KVP.Value & vbCrLf
      Next
    Catch ex As Exception
      Throw Logger.LogException_LogOnly(ex, "")
    End Try
  End Function

  Public Function ToXML(RootElement As String) As XDocument
    Dim XDoc As New XDocument
    Dim RootEl As New XElement(RootElement)
    XDoc.Add(RootEl)
    For Each Item As KeyValuePair(Of String, String) In Me
      ' Each key becomes an element name, so a key that is not a valid XML name, such as "first
      ' name", makes the XName conversion throw.
      RootEl.Add(New XElement(Item.Key, Item.Value))
    Next
    Return XDoc
  End Function

  ''' <summary>
  ''' Produces &lt;Parent&gt;&lt;Child&gt;…pairs…&lt;/Child&gt;&lt;/Parent&gt;, with the pairs
  ''' nested one level lower than in ToXML.
  ''' </summary>
  Public Function ToXML_TwoNodes(ParentRootElement As String, ChildRootElement As String) As XDocument
    Dim XDoc As New XDocument
    Dim ParentRootEl As New XElement(ParentRootElement)
    Dim ChildRootEl As New XElement(ChildRootElement)
    XDoc.Add(ParentRootEl)
    ParentRootEl.Add(ChildRootEl)
    For Each Item As KeyValuePair(Of String, String) In Me
      ChildRootEl.Add(New XElement(Item.Key, Item.Value))
    Next
    Return XDoc
  End Function

  Public Function ToXML_TwoNodes(ParentRootElement As String, ChildRootElement As String, ChildAttributeName As String, ChildAttributeValue As String) As XDocument
    Dim XDoc As New XDocument
    Dim ParentRootEl As New XElement(ParentRootElement)
    Dim ChildRootEl As New XElement(ChildRootElement)
    XDoc.Add(ParentRootEl)
    ParentRootEl.Add(ChildRootEl)
    ' The attribute is set on the child element before the pair elements are added under it.
    ChildRootEl.SetAttributeValue(ChildAttributeName, ChildAttributeValue)
    For Each Item As KeyValuePair(Of String, String) In Me
      ChildRootEl.Add(New XElement(Item.Key, Item.Value))
    Next
    Return XDoc
  End Function

  Public Function ToXML_EmbeddedElement(RootElement As String, EmbeddedXML As XElement) As XDocument
    Dim XDoc As New XDocument
    Dim RootEl As New XElement(RootElement)
    XDoc.Add(RootEl)
    For Each Item As KeyValuePair(Of String, String) In Me
      RootEl.Add(New XElement(Item.Key, Item.Value))
    Next
    ' The embedded element comes after all pair elements; if it already has a parent, LINQ to XML
    ' adds a copy of it.
    RootEl.Add(EmbeddedXML)
    Return XDoc
  End Function

  Public Function ToDataView(KeyColumnName As String, ValueColumnName As String) As DataView
    Return New DataView(ToDataTable(KeyColumnName, ValueColumnName))
  End Function

  Public Function ToDataTable(KeyColumnName As String, ValueColumnName As String) As DataTable
    Dim DataTable As New DataTable
    ' Two string columns hold one row per pair; if the two column names are the same, the second
    ' Columns.Add throws.
    DataTable.Columns.Add(KeyColumnName, GetType(String))
    DataTable.Columns.Add(ValueColumnName, GetType(String))
    For Each Item As KeyValuePair(Of String, String) In Me
      DataTable.Rows.Add(Item.Key, Item.Value)
    Next
    Return DataTable
  End Function

  Public Function ToDataView_SingleRow() As DataView
    Return New DataView(ToDataTable_SingleRow)
  End Function

  ''' <summary>
  ''' Gives the transposed form: one column per key and a single row of values.
  ''' </summary>
  Public Function ToDataTable_SingleRow() As DataTable
    Dim DataTable As New DataTable
    For Each Item As KeyValuePair(Of String, String) In Me
      DataTable.Columns.Add(Item.Key, GetType(String))
      ' The row is created on the first key only, so an empty dictionary returns a table with no
      ' columns and no rows.
      If DataTable.Rows.Count = 0 Then DataTable.Rows.Add()
      DataTable.Rows(0)(Item.Key) = Item.Value
    Next
    Return DataTable
  End Function

  ''' <summary>
  ''' Map Source Object to New Destination of Type Class
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ToClass(Of T As {IymwDictionary, New})() As T
    ' The new object supplies both the ListType and the AdditionalParameters collection that
    ' receives keys with no matching member.
    Dim X = Activator.CreateInstance(Of T)()
    ToClass(Of T)(X, X.AdditionalParameters, X.ListType)
    Return X
  End Function

  ''' <summary>
  ''' Map Source Object to New Destination of Type Class
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ToClass(Of T As {New})(NotFoundDestination As solvodexDictionary, ListType As EnumListTypes) As T
    ' For types without IymwDictionary, the caller supplies the collection for unmatched keys (it
    ' may be Nothing) and the ListType.
    Dim X = Activator.CreateInstance(Of T)()
    ToClass(Of T)(X, NotFoundDestination, ListType)
    Return X
  End Function

  ''' <summary>
  ''' Map Source Object to Existing Destination of Type Class
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ToClass(Of T As {IymwDictionary})(Destination As T) As T
    ' Fills an existing object in place, using its own ListType and AdditionalParameters.
    Return ToClass(Of T)(Destination, Destination.AdditionalParameters, Destination.ListType)
  End Function

  ''' <summary>
  ''' Map Source Object to Existing Destination of Type Class
  ''' </summary>
  ''' <typeparam name="T"></typeparam>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ToClass(Of T)(Destination As T, NotFoundDestination As solvodexDictionary, ListType As EnumListTypes) As T
    ' Runs in two passes: String members that are still Nothing are first set to "", then each key
    ' is matched to a member of that name, ignoring case, and converted to the member's type.
    Try
      Select Case ListType
        Case EnumListTypes.Fields, EnumListTypes.Unknown
          Dim Fields As FieldInfo() = Destination.GetType.GetFields(BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
          For Each Field In Fields
            If Field.IsNonSerialized Then Continue For
            ' Only String fields are defaulted, so after mapping every string field is non-null
            ' even when no key named it.
            If Field.GetValue(Destination) Is Nothing Then
              If Field.FieldType = GetType(String) Then Field.SetValue(Destination, "")
            End If
          Next
          For Each Item As KeyValuePair(Of String, String) In Me
            ' A reflected key such as "Address.City" matches no field name, so nested keys from
            ' the reflection Add end up in NotFoundDestination.
            Dim Field As FieldInfo = Destination.GetType.GetField(Item.Key, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
            If Field Is Nothing Then
              ' AddOrUpdate with False overwrites, so an unmatched key that is already present
              ' takes the newer value.
              If NotFoundDestination IsNot Nothing Then NotFoundDestination.AddOrUpdate(Item.Key, Item.Value, False)
              Continue For
            End If
            ' Each recognised type goes through its own Nz helper with False, 0 or Date.MinValue
            ' as the second argument; any other type falls to the Else branch.
            Select Case Field.FieldType
              Case GetType(Boolean) : Field.SetValue(Destination, NzBool(Item.Value, False))
              Case GetType(Integer) : Field.SetValue(Destination, NzInt(Item.Value, 0))
              Case GetType(Short) : Field.SetValue(Destination, NzShort(Item.Value, 0))
              Case GetType(Decimal) : Field.SetValue(Destination, NzDec(Item.Value, 0D))
              Case GetType(Long) : Field.SetValue(Destination, NzLng(Item.Value, 0L))
              Case GetType(Date) : Field.SetValue(Destination, NzDate(Item.Value, Date.MinValue))
              Case Else
                If IsEnum(Field.FieldType) Then
                  ' An enum member with neither the string nor the int marker may hold a number,
                  ' so "3" is stored through NzInt, while "Red" fails TryParse and goes on to
                  ' xEnumParse.
                  If Field.IsEnumAsString = False AndAlso Field.IsEnumAsInt = False Then
                    'This is an EMPTY ENUM => 0 Generated via the xCore_Generate Class
                    '  We Check if this is the Case...
                    'Check if the String is a Numeric Value.
                    Dim StringValue As String = Item.Value
                    Dim TestInt As Integer = 0
                    If Integer.TryParse(StringValue, TestInt) Then
                      'Where .TryParse() is successful, we know that the Value is NUMBER, either a String representation of the number or an integer.
                      Field.SetValue(Destination, NzInt(Item.Value, 0))
                      Continue For
                    End If
                  End If
                  Field.SetValue(Destination, Field.FieldType.xEnumParse(Item.Value))
                  Continue For
                ElseIf GetType(ISerializable).IsAssignableFrom(Field.FieldType) Then
                  ' Needs a parameterless constructor; Deserialize reads the text that Serialize
                  ' wrote in the reflection Add.
                  Dim obj As ISerializable = DirectCast(Activator.CreateInstance(Field.FieldType), ISerializable)
                  obj.Deserialize(Item.Value)
                  Field.SetValue(Destination, obj)
                Else
                  ' Every other field type, String included, gets the text through Nz.
                  Field.SetValue(Destination, Nz(Item.Value, ""))
                End If
            End Select
          Next
        Case EnumListTypes.Properties
          ' GetProperties with no flags returns the public properties; each is checked for the
          ' NonSerialized marker before its value is read.
          Dim Properties As PropertyInfo() = Destination.GetType.GetProperties
          For Each PropertyInfo In Properties
            If PropertyInfo.IsNonSerialized Then Continue For
            If PropertyInfo.GetValue(Destination, Nothing) Is Nothing Then
              If PropertyInfo.PropertyType = GetType(String) Then PropertyInfo.SetValue(Destination, "", Nothing)
            End If
          Next
          For Each Item As KeyValuePair(Of String, String) In Me
            ' Looks up the property the same way as fields (public, instance, any case); unmatched
            ' keys again go to NotFoundDestination.
            Dim PropertyInfo As PropertyInfo = Destination.GetType.GetProperty(Item.Key, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
            If PropertyInfo Is Nothing Then
              If NotFoundDestination IsNot Nothing Then NotFoundDestination.AddOrUpdate(Item.Key, Item.Value, False)
              Continue For
            End If
            Dim PropertyType = PropertyInfo.PropertyType
            Select Case PropertyType
              Case GetType(Boolean) : PropertyInfo.SetValue(Destination, NzBool(Item.Value, False), Nothing)
              Case GetType(Integer) : PropertyInfo.SetValue(Destination, NzInt(Item.Value, 0), Nothing)
              Case GetType(Decimal) : PropertyInfo.SetValue(Destination, NzDec(Item.Value, 0D), Nothing)
              Case GetType(Long) : PropertyInfo.SetValue(Destination, NzLng(Item.Value, 0L), Nothing)
              Case GetType(Date) : PropertyInfo.SetValue(Destination, NzDate(Item.Value, Date.MinValue), Nothing)
              Case Else
                If IsEnum(PropertyInfo.PropertyType) Then
                  If PropertyInfo.IsEnumAsString = False AndAlso PropertyInfo.IsEnumAsInt = False Then
                    'This is an EMPTY ENUM => 0 Generated via the xCore_Generate Class
                    '  We Check if this is the Case...
                    'Check if the String is a Numeric Value.
                    Dim StringValue As String = Item.Value
                    Dim TestInt As Integer = 0
                    If Integer.TryParse(StringValue, TestInt) Then
                      'Where .TryParse() is successful, we know that the Value is NUMBER, either a String representation of the number or an integer.
                      PropertyInfo.SetValue(Destination, NzInt(Item.Value, 0), Nothing)
                      Continue For
                    End If
                  End If
                  ' Non-numeric text is parsed by name with ignoreCase True, so "red" and "Red"
                  ' give the same member.
                  PropertyInfo.SetValue(Destination, [Enum].Parse(PropertyInfo.PropertyType, Nz(Item.Value, ""), True), Nothing)
                  Continue For
                Else
                  PropertyInfo.SetValue(Destination, Nz(Item.Value, ""), Nothing)
                End If
            End Select
          Next
        Case Else
          Throw New Exception("Type not supported")
      End Select
      'RETURN
      Return Destination
    Catch ex As Exception
      ' Any failure is passed to Logger.LogException_LogOnly and whatever it returns is thrown.
      Throw Logger.LogException_LogOnly(ex, "")
    End Try
  End Function

  ''' <summary>
  ''' Builds a JavaScript expression that reads variables named after the keys; values are not used.
  ''' Keys a and b give 'a='+a+'&amp;'+'b='+b.
  ''' </summary>
  Public Function ToParameters_JavaScript() As String
    Dim Output As New List(Of String)
    For Each Item As KeyValuePair(Of String, String) In Me
      Output.Add(String.Format("'{0}='+{0}", HttpUtility.UrlEncode(Item.Key)))
    Next
    Return String.Join("+'&'+", Output.ToArray)
  End Function

#End Region

#Region " ADDITIONS "

  ''' <summary>
  ''' The base Add throws on a key that is already present; the catch turns that into one of three
  ''' results.
  ''' </summary>
  Public Shadows Sub Add(Key As String, Value As String)
    Try
      MyBase.Add(Key, Value)
    Catch ex As Exception
      ' Same key with an equal value (case-insensitive under Option Compare Text) is only logged:
      ' with "Id"="5" stored, Add("ID","5") does nothing more.
      If ContainsKey(Key) AndAlso Me(Key) = Value Then
        Logger.Log(String.Format("Ignoring Duplicate Key Value Pair: {0} ({1})", Key, ex.Message) & Key)
      ElseIf TypeOf ex Is ArgumentException AndAlso ContainsKey(Key) Then
        Logger.Log(String.Format("An item with the same key has already been added: {0}", Key))
        Throw New xDuplicateKeyException(F("{0} (Key: {1})", ex.Message, Key), ex)
      Else
        ' Other failures are rethrown with the key appended and the original exception kept as
        ' inner.
        Throw New Exception(F("{0} (Key: {1})", ex.Message, Key), ex)
      End If
    End Try
  End Sub

  Public Function AddIfNotEmpty(Key As String, Value As String) As Boolean
    ' Under VB string comparison, Nothing equals "", so both null and empty values are skipped and
    ' False is returned.
    If Value = "" Then Return False
    Add(Key, Value)
    Return True
  End Function

  Public Function AddIfNotZero(Key As String, Value As Decimal) As Boolean
    If Value = 0 Then Return False
    Add(Key, Nz(Value, ""))
    Return True
  End Function

  Public Shadows Function Add(Source As solvodexDictionary, Optional KeyPrefix As String = "") As solvodexDictionary
    For Each KVP In Source
      ' The prefix is put in front of every key, so "Addr." plus "City" gives "Addr.City"; each
      ' pair goes through the duplicate-tolerant Add.
      Add(KeyPrefix & KVP.Key, KVP.Value)
    Next
    Return Me
  End Function

  Public Shadows Function Add(Source As String) As solvodexDictionary
    ' "a=1&b=2" gives a=1 and b=2, with values URL-decoded by ParseQueryString.
    Return Add(HttpUtility.ParseQueryString(Source), "")
  End Function

  Public Shadows Function Add(Source() As Byte) As solvodexDictionary
    Return Add(Source.GetString)
  End Function

  Public Shadows Function Add(Source As NameValueCollection, Optional KeyPrefix As String = "") As solvodexDictionary
    Try
      'Parameters, ParametersCaseInsensitive,  uses this function
      For Each Key As String In Source.Keys
        ' ParseQueryString files tokens without "=" under a Nothing key, so "flag&a=1" gives
        ' "flag" with an empty value and "a" with "1".
        If Key Is Nothing Then
          For Each Value In Source.GetValues(Key)
            If Value <> "" Then Add(KeyPrefix & Value, "")
          Next
        Else
          ' A key that appears more than once, as in "a=1&a=2", has several values and is rejected
          ' rather than joined.
          If Source.GetValues(Key).Length > 1 Then
            Throw New Exception(String.Format("Duplicate Keys Found: [{0}]", Nz(Key, "")))
          End If
          Add(KeyPrefix & Key, Source(Key))
        End If
      Next
      Return Me
    Catch ex As Exception
      Throw Logger.LogException_LogOnly(ex, "")
    End Try
  End Function

  Public Shadows Function Add(Source As DataTable, KeyColumnName As String, ValueColumnName As String) As solvodexDictionary
    ' A fresh DataView over the table with no filter, so every current row is read.
    Return Add(New DataView(Source), KeyColumnName, ValueColumnName)
  End Function

  Public Shadows Function Add(Source As DataView, KeyColumnName As String, ValueColumnName As String) As solvodexDictionary
    'A global function to support the conversion of a (2 Column) DataTable
    'into a solvodexDictionary Column handling...
    For Each Row As DataRowView In Source
      ' Both cells go through Nz, so a DBNull key or value is stored as text rather than stopping
      ' the loop.
      Add(Nz(Row(KeyColumnName), ""), Nz(Row(ValueColumnName), ""))
    Next
    Return Me
  End Function

  Public Shadows Function Add(Source As DataRow) As solvodexDictionary
    ' Every column of the row becomes a key named after the column.
    For Each DC As DataColumn In Source.Table.Columns
      Add(DC.ColumnName, Nz(Source(DC), ""))
    Next
    Return Me
  End Function

  Public Shadows Function Add(Source As DataRowView) As solvodexDictionary
    Return Add(Source.Row)
  End Function

  Public Shadows Function Add(Source As Type) As solvodexDictionary
    '.Add(GetType(solvodex.Common.Enums.SortTypes))
    For Each Value As Integer In [Enum].GetValues(Source)
      ' Key is the numeric value and value is the member name: an enum with A=0 and B=5 gives
      ' "0"="A" and "5"="B". Source must be an enum type.
      Add(Nz(Value, ""), [Enum].GetName(Source, Value))
    Next
    Return Me
  End Function

  Public Shadows Function Add(KVP As KeyValuePair(Of String, String)) As solvodexDictionary
    ' Returns Me so calls can be chained.
    Add(KVP.Key, KVP.Value)
    Return Me
  End Function

  Public Shadows Function Add(Source As HttpSessionStateBase, Optional KeyPrefix As String = "") As solvodexDictionary
    For Each Key As String In Source.Keys
      Add(KeyPrefix & Key, Nz(Source(Key), ""))
    Next
    Return Me
  End Function

  Public Shadows Function Add(Source As Object, ListType As EnumListTypes, Optional KeyPrefix As String = "") As solvodexDictionary
    Try
      Select Case ListType
        Case EnumListTypes.Fields, EnumListTypes.Unknown
          ' Flattens the object into pairs keyed by member name, with nested objects prefixed by
          ' their member name and a dot.
          Dim Fields As FieldInfo() = Source.GetType.GetFields(BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public)
          For Each Field In Fields
            If Field.IsNonSerialized Then Continue For
            Dim FieldValue = Field.GetValue(Source)
            Select Case Field.FieldType
              ' Simple types are stored as text through Nz, with Nothing stored through Nz as
              ' well.
              Case GetType(Boolean), GetType(Integer), GetType(Decimal), GetType(Short), GetType(String), GetType(Long), GetType(Object), GetType(Date)
                Add(KeyPrefix & Field.Name, Nz(FieldValue, ""))
              Case GetType(solvodexDictionary)
                ' A nested solvodexDictionary is merged with the current prefix only, not the
                ' field name, so its keys sit at the same level as the outer fields.
                If FieldValue IsNot Nothing Then Add(DirectCast(FieldValue, solvodexDictionary), KeyPrefix)
              Case Else
                Select Case Field.FieldType.BaseType
                  ' Event backing delegates are skipped.
                  Case GetType(MulticastDelegate) 'Events
                  Case GetType([Enum])
                    ' String-marked enums are stored only when non-zero, int-marked ones always,
                    ' as their number; enums with neither marker are left out, so ToClass leaves
                    ' those members untouched.
                    If Field.IsEnumAsString AndAlso CInt(FieldValue) <> 0 Then
                      Add(KeyPrefix & Field.Name, Nz(FieldValue, ""))
                    ElseIf Field.IsEnumAsInt Then
                      Add(KeyPrefix & Field.Name, Nz(CInt(FieldValue), ""))
                    End If
                  Case Else
                    If GetType(IymwDictionary).IsAssignableFrom(Field.FieldType) Then
                      Dim Item As IymwDictionary = DirectCast(FieldValue, IymwDictionary)
                      ' Recurses with the object's own ListType, so a field Address whose City is
                      ' "Paris" gives "Address.City"="Paris".
                      If Item IsNot Nothing Then Add(CObj(Item), Item.ListType, KeyPrefix & Field.Name & ".")
                    ElseIf GetType(ISerializable).IsAssignableFrom(Field.FieldType) Then 'e.g. Point Class
                      ' A null ISerializable member is stored as an empty value; otherwise its
                      ' Serialize text is stored, which ToClass passes back to Deserialize.
                      If FieldValue Is Nothing Then
                        Add(KeyPrefix & Field.Name, "")
                      Else
                        Add(KeyPrefix & Field.Name, DirectCast(FieldValue, ISerializable).Serialize)
                      End If
                    Else
                      ' Any other field type stops the flattening, so new member types must be
                      ' handled above before objects that contain them can be added.
                      Throw New Exception(F("Unknown Field: {0}{CR}Type: {1} (Dictionary)", Field.Name, Field.FieldType.Name.ToString))
                    End If
                End Select
            End Select
          Next
        Case EnumListTypes.Properties
          ' Property values are read with no index arguments, and the same type rules as the field
          ' branch apply.
          Dim Properties As PropertyInfo() = Source.GetType.GetProperties()
          For Each PI In Properties
            If PI.IsNonSerialized Then Continue For
            Dim FieldValue = PI.GetValue(Source, Nothing)
            Select Case PI.PropertyType
              Case GetType(Boolean), GetType(Integer), GetType(Decimal), GetType(Short), GetType(String), GetType(Long), GetType(Object), GetType(Date)
                Add(KeyPrefix & PI.Name, Nz(FieldValue, ""))
              Case GetType(solvodexDictionary)
                If FieldValue IsNot Nothing Then Add(DirectCast(FieldValue, solvodexDictionary), KeyPrefix)
              Case Else
                Select Case PI.PropertyType.BaseType
                  Case GetType(MulticastDelegate) 'Events
                  Case GetType([Enum])
                    If PI.IsEnumAsString AndAlso CInt(FieldValue) <> 0 Then
                      Add(KeyPrefix & PI.Name, Nz(FieldValue, ""))
                    ElseIf PI.IsEnumAsInt Then
                      Add(KeyPrefix & PI.Name, Nz(CInt(FieldValue), ""))
                    End If
                  Case Else
                    If GetType(IymwDictionary).IsAssignableFrom(PI.PropertyType) Then
                      Dim Item As IymwDictionary = DirectCast(FieldValue, IymwDictionary)
                      If Item IsNot Nothing Then Add(CObj(Item), Item.ListType, KeyPrefix & PI.Name & ".")
                    ElseIf Not PI.PropertyType.FullName.StartsWith("System.Collections.Generic") AndAlso Not PI.PropertyType.FullName.StartsWith("System.Data.DataRelationCollection") Then
                      ' Matching is on the short type name, so a type with one of these names from
                      ' any namespace is treated the same way.
                      Select Case PI.PropertyType.Name.ToString
                        Case _
                          "solvodexObject",
                          "solvodexBoolean",
                          "solvodexString",
                          "solvodexInteger",
                          "solvodexDecimal"

                          Add(KeyPrefix & PI.Name, Nz(FieldValue, ""))

                        Case _
                          "clsPrimaryKey",
                          "clsBase",
                          "clsBase_List",
                          "KVP_Value_List",
                          "clsBase_LowLevel",
                          "solvodexSQL_LowLevel",
                          "List`1",
                          "solvodexSQL"
                          'Ignore these

                        Case Else
                          ' Property types that match none of the listed names throw and abort the
                          ' whole Add.
                          Throw New Exception(F("Unknown Property: {0}{CR}Type: {1} (Dictionary)", PI.Name, PI.PropertyType.Name.ToString))
                      End Select
                    End If
                End Select
            End Select
          Next
        Case Else
          Throw New Exception("Type not supported")
      End Select
      Return Me
    Catch ex As Exception
      Throw Logger.LogException_LogOnly(ex, "")
    End Try
  End Function

  Public Shadows Function Add(Source As List(Of String)) As solvodexDictionary
    ' Each item is both key and value; ["a","A"] keeps only "a" because the second Add finds an
    ' equal pair and just logs it.
    For Each Item As String In Source
      Add(Item, Item)
    Next
    Return Me
  End Function

#End Region

#Region " SHADOW OVERLOADS "

  Public Shadows Sub AddOrUpdate(CheckKey As String, Value As String, Optional UpdateOnlyIfEmpty As Boolean = False)
    ' New keys are always added; existing keys are overwritten unless UpdateOnlyIfEmpty is set, in
    ' which case only a "" or Nothing value is replaced.
    If ContainsKey(CheckKey) Then
      If UpdateOnlyIfEmpty = True Then
        If Me.Item(CheckKey) = "" Then
          Me.Item(CheckKey) = Value
        End If
      Else
        Me.Item(CheckKey) = Value
      End If
    Else
      Add(CheckKey, Value)
    End If
  End Sub

  Public Shadows Sub RemoveIfExists(Key As String)
    ' Checks the key first, so removing a missing key does nothing.
    If ContainsKey(Key) Then
      Remove(Key)
    End If
  End Sub

  Public Shadows Function TryGetValue(Key As String) As String
    TryGetValue = ""
    ' On a miss the base TryGetValue sets the out value to Nothing, which Nz then turns back into
    ' "".
    MyBase.TryGetValue(Key, TryGetValue)
    Return Nz(TryGetValue, "")
  End Function

  Public Shadows Function TryGetValue_Trim(Key As String) As String
    Return TryGetValue(Key).Trim
  End Function

  Public Shadows Function TryGetValue_Trim(ParamArray Keys() As String) As String
    Return TryGetValue(Keys).Trim
  End Function

  Public Shadows Function TryGetValue(ParamArray Keys() As String) As String
    'This will take a single key for values in PRIORITY.
    '.e.g. TryGetValue(clsWhatsOn.FN_Cookie_SortType, FN_SortType)
    '
    'This means: Take Value from the First Key where a Match exists,
    '  if No Matches exist for the First Key, move onto the Second Key etc....
    '
    'Initialize
    TryGetValue = ""
    If Keys IsNot Nothing Then
      ' Keys are tried in order and the first hit wins: with only "sort"="date" stored,
      ' TryGetValue("cookieSort","sort") returns "date"; no hits, or Keys being Nothing, gives "".
      For Each Key In Keys
        'Try to find the First Matching Key.
        If MyBase.TryGetValue(Key, TryGetValue) = True Then Exit For
      Next
    End If
    Return Nz(TryGetValue, "")
  End Function

  Public Sub Dispose() Implements System.IDisposable.Dispose
    ' Only suppresses finalization; the entries remain usable afterwards.
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class
End Namespace
