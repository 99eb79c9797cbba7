' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the extension modules on strings, sequences, dictionaries, enums, types, numbers and dates, and SafeInvoke.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace FenvoRix.Foundation

    Public Module StringExtensions

        ''' <summary>Whether <paramref name="search"/> occurs in the text under <paramref name="comparison"/>; False for no text.</summary>
        <Extension()>
        Public Function Contains(value As String, search As String, comparison As StringComparison) As Boolean
            Return value IsNot Nothing AndAlso value.IndexOf(search, comparison) >= 0
        End Function

        ''' <summary>String.Equals of the text and <paramref name="other"/> under <paramref name="comparison"/>.</summary>
        <Extension()>
        Public Function Equivalent(value As String, other As String, comparison As StringComparison) As Boolean
            Return String.Equals(value, other, comparison)
        End Function

        ''' <summary>String.IsNullOrWhiteSpace called on the text: <c>text.IsNullOrWhitespace</c>.</summary>
        <Extension()>
        Public Function IsNullOrWhitespace(value As String) As Boolean
            Return String.IsNullOrWhiteSpace(value)
        End Function

        ''' <summary>The text cut to <paramref name="maxLength"/> characters, ending in "..." when cut.</summary>
        <Extension()>
        Public Function LeftWithElispis(value As String, maxLength As Integer) As String
            If value Is Nothing OrElse value.Length <= maxLength Then Return value
            If maxLength <= 3 Then Return value.Substring(0, Math.Max(maxLength, 0))
            Return value.Substring(0, maxLength - 3) & "..."
        End Function

        ''' <summary>"WorkPhoneNumber" gives "Work Phone Number"; "HTMLFile" gives "HTML File".</summary>
        <Extension()>
        Public Function ToSpaceSeperatedPascalCaseString(value As String) As String
            If String.IsNullOrEmpty(value) Then Return value
            Return Regex.Replace(value, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])|(?<=[A-Za-z])(?=[0-9])", " ")
        End Function

        <Extension()>
        Public Function Repeat(value As String, count As Integer) As String
            Return String.Concat(Enumerable.Repeat(value, Math.Max(count, 0)))
        End Function

        ''' <summary>The text with every character a file name can't hold replaced by "_".</summary>
        <Extension()>
        Public Function GetSafeFileName(value As String) As String
            If value Is Nothing Then Return Nothing
            Dim invalid = IO.Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}).ToArray()
            Return New String(value.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
        End Function

        ''' <summary>True when the text holds one or more e-mail addresses split by <paramref name="separator"/>, all valid (blank entries skipped). Empty text is not valid.</summary>
        <Extension()>
        Public Function IsValidEmailAddress(value As String, separator As Char) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False
            Dim addresses = value.Split(separator).Select(Function(a) a.Trim()).Where(Function(a) a.Length > 0).ToList()
            Return addresses.Any AndAlso addresses.All(Function(a) Regex.IsMatch(a, "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$"))
        End Function

        ''' <summary>True when the text is one valid e-mail address.</summary>
        <Extension()>
        Public Function IsValidEmailAddress(value As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(value) AndAlso Regex.IsMatch(value.Trim(), "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$")
        End Function

        ''' <summary>Whether the phone number holds <paramref name="search"/>, comparing digits only ("(02) 9876-5432" holds "98765"). A search without digits is looked for as text.</summary>
        <Extension()>
        Public Function ContainsPhoneNumber(value As String, search As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse String.IsNullOrEmpty(search) Then Return False
            Dim searchDigits = New String(search.Where(AddressOf Char.IsDigit).ToArray())
            If searchDigits.Length = 0 Then Return value.IndexOf(search, StringComparison.CurrentCultureIgnoreCase) >= 0
            Return New String(value.Where(AddressOf Char.IsDigit).ToArray()).Contains(searchDigits)
        End Function

        ''' <summary>The plain text of RTF ("{\rtf..."); other text is returned as it is.</summary>
        <Extension()>
        Public Function RemoveRichTextFormatting(value As String) As String
            If value Is Nothing OrElse Not value.TrimStart().StartsWith("{\rtf") Then Return value
            Dim text = Regex.Replace(value, "\{\\\*[^{}]*(\{[^{}]*\}[^{}]*)*\}", "")
            text = Regex.Replace(text, "\{\\(fonttbl|colortbl|stylesheet|info)[^{}]*(\{[^{}]*\}[^{}]*)*\}", "")
            text = Regex.Replace(text, "\\'([0-9a-fA-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
            text = Regex.Replace(text, "\\(par|line)\b ?", vbCrLf)
            text = Regex.Replace(text, "\\tab\b ?", vbTab)
            text = Regex.Replace(text, "\\([{}\\])", Function(m) ChrW(1) & m.Groups(1).Value)
            text = Regex.Replace(text, "\\[a-zA-Z]+-?\d* ?", "")
            text = text.Replace("{", "").Replace("}", "").Replace(ChrW(1), "")
            Return text.Trim(ControlChars.Cr, ControlChars.Lf, " "c)
        End Function

        ''' <summary>The text escaped for a URL; with <paramref name="spacesAsPlus"/> spaces become "+".</summary>
        <Extension()>
        Public Function GetSafeUrl(value As String, spacesAsPlus As Boolean) As String
            If value Is Nothing Then Return Nothing
            Dim escaped = Uri.EscapeDataString(value)
            Return If(spacesAsPlus, escaped.Replace("%20", "+"), escaped)
        End Function

        ''' <summary>The text as an Object (for COM parameters passed by reference).</summary>
        <Extension()>
        Public Function ToObject(value As String) As Object
            Return value
        End Function

    End Module

    Public Module IEnumerableExtensions

        <Extension()>
        Public Function IsNullOrEmpty(Of T)(source As IEnumerable(Of T)) As Boolean
            Return source Is Nothing OrElse Not source.Any()
        End Function

        <Extension()>
        Public Function IsNullOrEmpty(Of TKey, TValue)(source As IDictionary(Of TKey, TValue)) As Boolean
            Return source Is Nothing OrElse source.Count = 0
        End Function

        <Extension()>
        Public Sub ForEach(Of T)(source As IEnumerable(Of T), action As Action(Of T))
            For Each item In source.ToList()
                action(item)
            Next
        End Sub

        ''' <summary>Runs the action on each item with its index (from 0).</summary>
        <Extension()>
        Public Sub ForEachWithIndex(Of T)(source As IEnumerable(Of T), action As Action(Of T, Integer))
            Dim index = 0
            For Each item In source.ToList()
                action(item, index)
                index += 1
            Next
        End Sub

        ''' <summary>The selected texts joined by ", ", in the sequence's order.</summary>
        <Extension()>
        Public Function ToCommaSeperatedString(Of T)(source As IEnumerable(Of T), selector As Func(Of T, String)) As String
            Return String.Join(", ", source.Select(selector))
        End Function

        ''' <summary>As above, with the item type named by the caller: <c>items.ToCommaSeperatedString(Of Item)(selector)</c>.</summary>
        <Extension()>
        Public Function ToCommaSeperatedString(Of T)(source As IEnumerable, selector As Func(Of T, String)) As String
            Return String.Join(", ", source.Cast(Of T)().Select(selector))
        End Function

        ''' <summary>The selected texts sorted and joined by ", ".</summary>
        <Extension()>
        Public Function ToCommaSeperatedStringAscending(Of T)(source As IEnumerable(Of T), selector As Func(Of T, String)) As String
            Return String.Join(", ", source.Select(selector).OrderBy(Function(s) s, StringComparer.CurrentCulture))
        End Function

        <Extension()>
        Public Function ToConcurrentDictionary(Of T, TKey)(source As IEnumerable(Of T), keySelector As Func(Of T, TKey)) As ConcurrentDictionary(Of TKey, T)
            Return New ConcurrentDictionary(Of TKey, T)(source.Select(Function(i) New KeyValuePair(Of TKey, T)(keySelector(i), i)))
        End Function

        ''' <summary>The items of both sequences, first ones first, keeping one item per key.</summary>
        <Extension()>
        Public Function DistinctUnion(Of T, TKey)(first As IEnumerable(Of T), second As IEnumerable(Of T), keySelector As Func(Of T, TKey)) As IEnumerable(Of T)
            Dim seen As New HashSet(Of TKey)
            Return first.Concat(second).Where(Function(i) seen.Add(keySelector(i))).ToList()
        End Function

        ''' <summary>The sum of the projected values (Enumerable.Sum for a <see cref="UnaryProjection(Of T, TResult)"/>).</summary>
        <Extension()>
        Public Function Sum(Of T)(source As IEnumerable(Of T), selector As UnaryProjection(Of T, Integer)) As Integer
            Return Enumerable.Sum(source, Function(i) selector(i))
        End Function

        ''' <summary>The middle value (the mean of the two middle values for an even count); 0 for none.</summary>
        <Extension()>
        Public Function Median(values As IEnumerable(Of Decimal)) As Decimal
            Dim sorted = values.OrderBy(Function(v) v).ToList()
            If sorted.Count = 0 Then Return 0
            Dim middle = sorted.Count \ 2
            Return If(sorted.Count Mod 2 = 1, sorted(middle), (sorted(middle - 1) + sorted(middle)) / 2)
        End Function

        ''' <summary>The sample standard deviation (n - 1); 0 for fewer than two values.</summary>
        <Extension()>
        Public Function StandardDeviation(values As IEnumerable(Of Decimal)) As Decimal
            Dim list = values.ToList()
            If list.Count < 2 Then Return 0
            Dim mean = list.Average()
            Return CDec(Math.Sqrt(CDbl(list.Sum(Function(v) (v - mean) * (v - mean)) / (list.Count - 1))))
        End Function

    End Module

    Public Module ICollectionExtensions

        Public Function IsNullOrEmpty(collection As ICollection) As Boolean
            Return collection Is Nothing OrElse collection.Count = 0
        End Function

    End Module

    Public Module DictionaryExtensions

        ''' <summary>The value under the key, added from <paramref name="valueFactory"/> when absent.</summary>
        <Extension()>
        Public Function GetOrAdd(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, valueFactory As Func(Of TKey, TValue)) As TValue
            Dim value As TValue = Nothing
            If Not dictionary.TryGetValue(key, value) Then
                value = valueFactory(key)
                dictionary.Add(key, value)
            End If
            Return value
        End Function

        ''' <summary>The value under the key; throws KeyNotFoundException naming the key when absent.</summary>
        <Extension()>
        Public Function GetValue(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey) As TValue
            Dim value As TValue = Nothing
            If Not dictionary.TryGetValue(key, value) Then Throw New KeyNotFoundException("The key '" & Convert.ToString(key) & "' is not in the dictionary.")
            Return value
        End Function

        ''' <summary>The value under the key; Nothing for no key or a key not there.</summary>
        <Extension()>
        Public Function GetValueOrNothing(Of TKey As Structure, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey?) As TValue
            Return IDictionary_Of.GetValueOrDefault(dictionary, key)
        End Function

        <Extension()>
        Public Sub AddOrReplace(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue), key As TKey, value As TValue)
            dictionary(key) = value
        End Sub

    End Module

    Partial Public Module EnumExtensions

        ''' <summary>The value's Description attribute text, or Nothing when it has none.</summary>
        <Extension()>
        Public Function GetDescription(value As [Enum]) As String
            Dim field = value.GetType().GetField(value.ToString())
            Dim attribute = If(field Is Nothing, Nothing, DirectCast(System.Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return attribute?.Description
        End Function

        ''' <summary>The value's Description attribute text, or else its name.</summary>
        <Extension()>
        Public Function GetDescriptionOrDefault(value As [Enum]) As String
            Return If(GetDescription(value), value.ToString())
        End Function

    End Module

    Public Module TypeExtensions

        ''' <summary>Whether the type (or the type under Nullable) is a numeric type.</summary>
        <Extension()>
        Public Function IsNumber(type As Type) As Boolean
            If type Is Nothing Then Return False
            Select Case Type.GetTypeCode(If(Nullable.GetUnderlyingType(type), type))
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return Not (If(Nullable.GetUnderlyingType(type), type)).IsEnum
                Case Else
                    Return False
            End Select
        End Function

    End Module

    Public Module IntegerExtensions

        ''' <summary>1 gives "1st", 2 "2nd", 3 "3rd", 11 "11th", 22 "22nd".</summary>
        <Extension()>
        Public Function ToStringWithSuffix(value As Integer) As String
            Dim lastTwo = Math.Abs(value) Mod 100
            Dim suffix = If(lastTwo >= 11 AndAlso lastTwo <= 13, "th", Choose(Math.Abs(value) Mod 10 + 1, "th", "st", "nd", "rd", "th", "th", "th", "th", "th", "th").ToString())
            Return value.ToString() & suffix
        End Function

    End Module

    Public Module DateTimeExtensions

        ''' <summary>Weekdays (Monday to Friday) from <paramref name="fromDate"/> to <paramref name="toDate"/>, negative when toDate is earlier; Nothing without a toDate.</summary>
        Public Function DifferenceInWeekDays(fromDate As Date, toDate As Date?) As Integer?
            If Not toDate.HasValue Then Return Nothing
            Dim first = fromDate.Date, last = toDate.Value.Date
            Dim sign = If(last < first, -1, 1)
            If sign < 0 Then
                Dim swap = first : first = last : last = swap
            End If
            Dim count = 0
            Dim day = first
            While day < last
                day = day.AddDays(1)
                If day.DayOfWeek <> DayOfWeek.Saturday AndAlso day.DayOfWeek <> DayOfWeek.Sunday Then count += 1
            End While
            Return sign * count
        End Function

        ''' <summary>Whether two date ranges share a moment. A range without a start or an end doesn't overlap anything.</summary>
        Public Function Overlaps(start1 As Date?, end1 As Date?, start2 As Date?, end2 As Date?) As Boolean
            If Not (start1.HasValue AndAlso end1.HasValue AndAlso start2.HasValue AndAlso end2.HasValue) Then Return False
            Return start1.Value <= end2.Value AndAlso start2.Value <= end1.Value
        End Function

        Public Function GetGreater(date1 As Date, date2 As Date) As Date
            Return If(date1 >= date2, date1, date2)
        End Function

    End Module

    Public Module ThreadingExtensions

        ''' <summary>
        ''' Runs <paramref name="action"/> on the UI thread when there is one (an open form) and this
        ''' is not it: waiting for it, or queued when <paramref name="runAsynchronously"/>. Otherwise
        ''' runs it here.
        ''' </summary>
        <Extension()>
        Public Sub SafeInvoke(Of T)(target As T, action As Action, Optional runAsynchronously As Boolean = False)
            Dim form = If(Application.OpenForms.Count > 0, Application.OpenForms(0), Nothing)
            If form IsNot Nothing AndAlso form.IsHandleCreated AndAlso form.InvokeRequired Then
                If runAsynchronously Then form.BeginInvoke(action) Else form.Invoke(action)
            Else
                action()
            End If
        End Sub

    End Module

End Namespace
