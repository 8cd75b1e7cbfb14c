Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Namespace RSS
''' <summary>
''' Types of receiver
''' </summary>
Public Enum ReceiverType
    ''' <summary>
    ''' Members are numbered 0 to 12 in order, so inserting one shifts the value of every later
    ''' member.
    ''' </summary>
    ICOMTuneMode
    RadioComPort
    FSX200
    FSX10bit
    FSX12bit
    FSX12bitSwitching
    SDR14
    RTLDongle
    RTLWideSpectrum
    DPS
    SDRPlay
    SingleReceiver
    DualReceiver
End Enum

''' <summary>
''' Color resolution of spectrum.
''' </summary>
Public Enum ColorRes
    bipolar
    twelvebit
    ''' <summary>
    ''' bipolar is 0 and twelvebit is 1. tenbit is fixed at 4, so values 2 and 3 are unused.
    ''' </summary>
    tenbit = 4
End Enum
End Namespace

Module Module1

    ''' <summary>
    ''' Return the first n letters from string s.
    '''Ignore all other characters
    ''' </summary>
    ''' <param name="s">Input string</param>
    ''' <returns>First n letters of s</returns>
    Public Function StringFirstLetters(ByRef s As String, ByRef n As Integer) As String
        ' n must be at least 1 and s must hold at least n ASCII letters. The loop stops only when
        ' n letters have been collected, and reading past the end of s throws.
        Dim k As Integer
        StringFirstLetters = ""
        k = 0
        Do
            ' Lower-casing before Asc lets the single range 97 to 122 (a to z) test both cases.
            ' Other characters, including accented letters, are skipped.
            If Asc(s.Substring(k, 1).ToLower) < 97 Or Asc(s.Substring(k, 1).ToLower) > 122 Then GoTo [continue]
            ' Letters keep their original case: "a1B-c" with n = 2 gives "aB".
            StringFirstLetters = StringFirstLetters & s.Substring(k, 1)
[continue]:
            k = k + 1
        Loop While Len(StringFirstLetters) <> n
    End Function
    ''' <summary>
    ''' Replace string u with string v in string s
    ''' </summary>
    ''' <param name="s">Input string</param>
    ''' <param name="u">String to find.</param>
    ''' <param name="v">String to replace u with.</param>
    ''' <returns>Original string with u replaced by v.</returns>
    Public Function StringReplace(ByRef s As String, ByRef u As String, ByRef v As String) As String
        If s.IndexOf(u) >= 0 Then
            ' Recursion continues only on the text after each match, so a v that contains u is not
            ' replaced again. "a.b.c" with "." and "-" gives "a-b-c".
            Return Left(s, s.IndexOf(u)) & v &
                StringReplace(s.Substring(s.IndexOf(u) + Len(u)), u, v)
        Else
            Return s
        End If
    End Function
    ''' <summary>
    ''' Take the first 'n' characters from the front of a string
    ''' or the whole rest of the string if it is less than 'n' characters.
    ''' </summary>
    ''' <param name="l">Input string</param>
    ''' <param name="n">Number of characters to take.</param>
    ''' <returns>The first 'n' characters from l.
    ''' l will then contain the remaining characters.</returns>
    Public Function StringTake(ByRef l As String, ByRef n As Integer) As String
        ' The taken part is trimmed but the remainder is not: "AB  CDE" with n = 4 returns "AB"
        ' and leaves l = "CDE". When l is exactly n long, all of it is taken and l becomes empty.
        If l.Length > n Then
            StringTake = l.Substring(0, n).Trim
            l = l.Substring(n)
        Else
            StringTake = l.Trim
            l = ""
        End If
    End Function

    ''' <summary>
    ''' Make first character upper case, rest lower case.
    '''  Repeat after each space, period, comma or underscore.
    ''' </summary>
    ''' <param name="a"></param>
    ''' <returns>String a with an upper case first char and lower case remainder</returns>
    Public Function adjustcase(ByRef a As String) As String
        Dim k As Integer = a.Length - 1
        ' A string of length 0 or 1 is just upper-cased.
        If k <= 0 Then Return a.ToUpper
        'Returns a - adjust case to first occurances of
        'space, ., comma or _
        Dim n As Integer = a.IndexOf(" ")
        Dim m As Integer = a.IndexOf(".")
        Dim i As Integer = a.IndexOf(",")
        Dim j As Integer = a.IndexOf("_")
        If n >= 0 Then k = System.Math.Min(k, n)
        If m >= 0 Then k = System.Math.Min(k, m)
        If i >= 0 Then k = System.Math.Min(k, i)
        If j >= 0 Then k = System.Math.Min(k, j)
        'we didn't find any word delimeters
        If k < 0 Or k = (a.Length - 1) Then
            'Just set first letter to uppercase
            If a.Length > 1 Then
                Return (a.Substring(0, 1).ToUpper & a.Substring(1).ToLower)
            Else
                Return a.ToUpper()
            End If
        ElseIf k = 0 Then
            ' A delimiter at the start is kept and the rest is processed as a new word.
            Return (a.Substring(0, 1) & adjustcase(a.Substring(1)))
        Else
            ' The delimiter is included in the lower-cased part, and the text after it starts a
            ' new word: "hello WORLD" gives "Hello World".
            Return (a.Substring(0, 1).ToUpper & a.Substring(1, k).ToLower &
                    adjustcase(a.Substring(k + 1)))
        End If
    End Function
    ''' <summary>
    ''' Remove all occurancses in string 's' of the string ch.
    ''' </summary>
    ''' <param name="s">Input string</param>
    ''' <param name="ch">String to remove from s</param>
    ''' <returns>s with ch removed.</returns>
    Public Function removechars(ByRef s As String, ByRef ch As String) As String
        Dim n As Int16 = s.IndexOf(ch)
        If n < 0 Then
            Return s
        End If
        If n = s.Length - 1 Then
            Return s.Substring(0, n)
        End If
        Return s.Substring(0, n) & removechars(s.Substring(n + ch.Length), ch)
    End Function

    Public Function noperiod(ByRef s As String) As String
        'Returns the left of the string up to first period if there is one
        Dim n As Integer = s.IndexOf(".")
        ' Only a name with a period is case-adjusted: "data.TXT" gives "Data", while "DATA" comes
        ' back unchanged.
        If n < 0 Then
            Return s
        Else
            Return adjustcase(s.Substring(0, n))
        End If
    End Function

    ''' <summary>
    ''' Only '/' is split on. "a/b/c" gives "c", a trailing '/' gives "", and backslash paths come
    ''' back whole.
    ''' </summary>
    Public Function LastSlash(ByRef s As String) As String
        'Return the part of s to the right of last 'solidus' (/)
        If s.IndexOf("/") >= 0 Then
            If s.Length > s.IndexOf("/") Then
                Return LastSlash(s.Substring(s.IndexOf("/") + 1))
            Else : Return ""
            End If
        Else : Return s
        End If
    End Function

    ''' <summary>
    ''' The converted copy is written to "cx.txt" in the current directory and then renamed over the
    ''' original. RenameFile accepts only a new name, so filename must be a bare file name in the
    ''' current directory; a name with folder parts is rejected with ArgumentException.
    ''' </summary>
    Public Sub U2D(ByRef filename As String)
        'convert UNIX files to DOS - add additional CR before LF (decimal 13 before 10)
        Dim fi As Integer = FreeFile()
        FileOpen(fi, filename, OpenMode.Binary)
        Dim fo As Integer = FreeFile()
        FileOpen(fo, "cx.txt", OpenMode.Binary)
        Dim s As Byte
        Dim s1 As Byte
        Const lf As Byte = 10
        Const cr As Byte = 13
        For i As Integer = 1 To LOF(fi)
            FileGet(fi, s)
            ' A lone LF gets a CR written before it, e.g. "a LF b" becomes "a CR LF b". s1 starts
            ' at 0, so a file that begins with LF also gets a CR.
            If s = lf And s1 <> cr Then FilePut(fo, cr)
            ' A CR not followed by LF gets an LF written before the current byte. Existing CR LF
            ' pairs pass through unchanged, so running the conversion twice changes nothing.
            If s1 = cr And s <> lf Then FilePut(fo, lf)
            FilePut(fo, s)
            s1 = s
        Next
        ' Both handles must be closed before the original is deleted and replaced.
        FileClose(fi, fo)
        My.Computer.FileSystem.DeleteFile(filename)
        My.Computer.FileSystem.RenameFile("cx.txt", filename)
    End Sub

    ''' <summary>
    ''' Find an XML tag in a string s, return contents of string within it, optionally 
    ''' remove text up to and including the tag
    ''' At present does not handle nested tags.
    ''' </summary>
    ''' <param name="s">String containing tags to return contents of.
    ''' Also page being parsed.  Trimmed of all text up to 'tag' if 'discard' =True</param>
    ''' <param name="tag">Tag name to find (excluding <>)</param>
    ''' <param name="discard">Remove text up to and including
    ''' end tag</param>
    ''' <returns>Contents of tag from token "<tag>"...."</tag>" inclusive</returns>
    ''' <remarks>To take an inner tag like <a href...> a</a> you would need to 
    ''' call it as:
    ''' Dim t as string
    ''' t = xmltag(s,"a")
    ''' t = xmltag(t,"article")
    ''' </remarks>
    Public Function XMLTag(ByRef s As String, tag As String, Optional discard As Boolean = True) As String
        Dim i As Integer
        Dim j As Integer
        Dim t As String
        ' Only the bare "<tag>" form matches, so a start tag with attributes is not found.
        If s.IndexOf("<" & tag & ">") >= 0 Then
            i = s.IndexOf("<" & tag & ">")
            If i < 0 Then Throw New System.ArgumentException("StringFunctions.XMLTag - start tag not found: " & tag)
            i += ("<" & tag & ">").Length
            ' The end tag is searched from the start of s, so it must follow the start tag.
            j = s.IndexOf("</" & tag & ">")
            If j < 0 Then Throw New System.ArgumentException("StringFunctions.XMLTag - end tag not found: " & tag)
            t = s.Substring(i, j - i).Trim
            If discard Then s = s.Substring(j + ("</" & tag & ">").Length)
        Else
            t = ""
            ' When the start tag is missing, "" is returned and, with discard, all of s is
            ' cleared.
            If discard Then s = ""
        End If
        ' Escaped "\\" and "\n" in the contents become a backslash and an LF.
        t = Text.RegularExpressions.Regex.Replace(t, "\\[\\n]", Function(m) If(m.Value = "\\", "\", vbLf))
        Return t
    End Function
    ''' <summary>
    ''' Add XML tags <i>tag</i> to the beginning and end of string <i>s</i>.
    ''' </summary>
    ''' <param name="s">String to enclose.</param>
    ''' <param name="tag">XML tag to add to either end of <i>s</i>.</param>
    ''' <returns></returns>
    Public Function XMLEnclose(ByRef s As String, ByRef tag As String) As String
        Return "<" & tag & ">" & s & "</" & tag & ">"
    End Function
    ''' <summary>
    ''' Find a string bounded by <i>after</i> and <i>before</i> 
    ''' </summary>
    ''' <param name="s">String or page to be searched</param>
    ''' <param name="after">The token to find the string after or blank to start at the beginning</param>
    ''' <param name="before">Token to find string before or blank to end at end of string</param>
    ''' <param name="discard">If True (default) discard all text in string up to and including
    ''' end token.  String s is then trimmed to start at the character after the end token.
    ''' </param>
    ''' <returns>The text between after and before, trimmed if discard=True</returns> 
    ''' <remarks>If the after token is not found a blank string is returned.
    ''' If the before token is not found an exception is raised.
    ''' </remarks>
    Public Function StringBounded(ByRef s As String, after As String,
                                     before As String, Optional discard As Boolean = True) As String
        ' A Nothing or empty s, or an after token that is not found, returns "" and leaves s
        ' untouched.
        If IsNothing(s) OrElse s = "" Then Return ""
        Dim t As String = s
        Dim r As String
        If after <> "" Then
            If t.Contains(after) Then
                t = t.Substring(t.IndexOf(after) + after.Length)
            Else
                Return ""
            End If
        End If
        ' With before empty, everything after the after token is returned and, with discard, s
        ' becomes that same text. With s = "x=1;y=2", after "=" and before ";", the result is "1"
        ' and s becomes "y=2".
        If before <> "" Then
            If t.Contains(before) Then
                r = t.Substring(0, t.IndexOf(before))
                t = t.Substring(t.IndexOf(before) + before.Length)
            Else : Throw New ApplicationException("StringBounded -- end string was not found in the page after the start string: " & before)
            End If
        Else
            r = t
        End If
        If discard Then s = t
        Return r
    End Function
    ''' <summary>
    ''' Return a string from a C/printf style template.
    ''' </summary>
    ''' <param name="temp">Template string.  For %1 should be of form: %1" %1d" etc.</param>
    ''' <param name="i">Integer to put into template</param>
    ''' <returns>C/printf style template string created with i as i% or substring
    ''' determined by %1"t"u?xxx.  i.e. string between first " and that ".  
    ''' Text after first "." is ignored.
    ''' Or x.. if : is present.  Tests for ? before : and testing terminated by ?</returns>
    ''' <remarks></remarks>
    Public Function StringTemplate(ByVal temp As String, ParamArray i() As Integer) As String
        ' Example: ch%1"00"MHz?1:5 with 7 gives s(0) = "ch", z(0) = "00" used as a .NET numeric
        ' format, and z(1) cut at '?' gives "MHz", so the result is "ch07MHz". Only i(0) is used.
        ' The template needs text before %1", because RemoveEmptyEntries drops an empty leading
        ' piece and the indices below would shift.
        Dim s() As String = temp.Split(New String() {"%1"""}, StringSplitOptions.RemoveEmptyEntries)
        Dim z() As String = s(1).Split(New Char() {""""c})
        Return s(0) & i(0).ToString(z(0)) & z(1).Split(New Char() {"?"c})(0)
    End Function

    'Read strings provided at the end of a template string with the form %1
    Public Function StringIterationLimits(ByVal temp As String) As Integer()
        ' The limits follow '?' as "low:high", so "...?1:5" gives {1, 5}. Val reads the leading
        ' number of each part, giving 0 for non-numeric text. With no '?' the result is an empty
        ' array.
        Dim s() As String = temp.Split(New Char() {"?"c})
        Dim t() As String
        If s.GetLength(0) > 1 Then
            ' A '?' must be followed by a ':', or t(1) is out of range.
            t = s(1).Split(New Char() {":"c})
            If t.GetLength(0) > 0 Then
                StringIterationLimits = New Integer() {Val(t(0)), Val(t(1))}
            Else : Return New Integer() {}
            End If
        Else : Return New Integer() {}
        End If
    End Function

    ''' <summary>
    ''' Replace a bounded environment variable string within %..% with its value 
    ''' </summary>
    ''' <param name="s">String to scan for %..%,</param>
    ''' <returns>s with any environment variable %..% replaced with its contents</returns>
    Public Function InsertEnvironmentVariable(ByVal s As String) As String
        Dim t, u, v As String
        ' Only the first %name% pair is looked at, and every occurrence of that same token is then
        ' replaced. A single '%' with no closing one makes StringBounded throw. "%%" gives an
        ' empty name and returns s unchanged.
        t = StringBounded(s, "%", "%", False)
        If t <> "" Then
            u = "%" & t & "%"
            ' An undefined variable gives an empty string from Environ, so its token is removed.
            v = Environ(t)
            Return StringReplace(s, u, v)
        Else : Return s
        End If
    End Function

    ''' <summary>
    ''' Module members are shared, so this is one stack for the whole program. It starts as a
    ''' zero-length array, so the first push stores at index 0.
    ''' </summary>
    Private directorystack(-1) As String
    Public Sub pushdir(ByVal dir As String)
        'save current directory and optionally chdir to dir
        'saved directory is popped off stack by popdir
        Dim i As Integer = directorystack.GetLength(0)
        ReDim Preserve directorystack(i)
        directorystack(i) = My.Computer.FileSystem.CurrentDirectory
        ' Passing Nothing only saves the current directory. Otherwise the first %name% in dir is
        ' expanded before changing to it.
        If Not IsNothing(dir) Then My.Computer.FileSystem.CurrentDirectory = InsertEnvironmentVariable(dir)
    End Sub
    ''' <summary>
    ''' Each popdir must pair with an earlier pushdir; on an empty stack directorystack(i - 1) is
    ''' out of range.
    ''' </summary>
    Public Sub popdir()
        Dim i As Integer = directorystack.GetLength(0)
        If Not IsNothing(directorystack(i - 1)) Then
            My.Computer.FileSystem.CurrentDirectory = directorystack(i - 1)
        End If
        Select Case i
            ' Popping the last entry resets the stack to the zero-length array.
            Case 1 : ReDim directorystack(-1)
            Case Else : ReDim Preserve directorystack(i - 2)
        End Select
    End Sub

    ''' <summary>
    ''' Format a number using C style formatting.
    ''' </summary>
    ''' <param name="s">Format template.  Formatting all done with %d format character.
    ''' i.e. %5d, %d, %x etc. to decimal, hex, octal.  May also contain text.</param>
    ''' <param name="val">Integer value to format</param>
    ''' <param name="padchar">Character to pad to left of formatted number with</param>
    ''' <returns>s reformatted using padchar to pad the number to the left 
    ''' so no more than formatting field.  </returns>
    ''' <remarks>Currently only integer (%d) values are supported.</remarks>
    Public Function CFormatting(ByVal s As String, val As Integer,
                                Optional padchar As Char = "0"c) As String
        Dim fmtchar As String
        Dim j As Integer
        Dim n As Integer
        Dim m As Integer
        Dim i() As Integer
        Dim result As String
        'Return s if no format character
        m = s.IndexOf("%"c)
        If m < 0 Then Return s
        'start on legal command format characters
        Dim ts As String
        Dim a, b As String
        ts = s.Substring(m)
        Dim p As ArgumentOutOfRangeException
        'Find black of format characters and the one to process
        i = New Integer() {ts.IndexOf("d"c),
        ts.IndexOf("h"c),
        ts.IndexOf("x"c),
        ts.IndexOf("o"c)}
        ' Only the first '%' in s is handled. The specifier is the earliest d, h, x or o after it,
        ' and n is that letter's offset from the '%'.
        n = 1000000
        j = -1
        For k As Integer = 0 To i.Length - 1
            If i(k) > 0 Then
                If n > i(k) Then
                    j = k
                    n = i(k)
                End If
            End If
        Next
        If j < 0 Then Return s
        'get formatting character
        fmtchar = ts.Substring(n, 1)
        'split formatting command
        a = s.Substring(0, m)
        Try
            ' b is the text after the specifier letter, and any further '%' in it is left as it
            ' is.
            b = s.Substring(m + n + 1)
        Catch p
            b = ""
        End Try
        'format value
        Select Case fmtchar
            Case "d"
                result = val.ToString
            ' h and x both give lower-case hexadecimal through Format's "x".
            Case "h", "x"
                result = Format(val, "x")
            Case "o"
                result = Oct(val)
            Case Else ' for no match or NULL throw exception
                Throw New ArgumentException("Scripting.CFormatting - invalid or no formatting character: " & fmtchar)
        End Select
        ' Offset 1 means the letter follows '%' directly, as in "%d", so no width applies.
        ' Otherwise the characters in between are read as the width: "ch%4d" with 7 gives "ch0007"
        ' with the default pad character.
        If n <> 1 Then
            'only do formatting if length is not 1
            'get length to format to
            j = CInt(ts.Substring(1, i(j) - 1))
            'format number
            result = result.PadLeft(j, padchar)
        End If
        Return a & result & b
    End Function

    ''' <summary>
    ''' Formats any number of data objects to a string.
    ''' </summary>
    ''' <param name="formatstring">Format string containing standard C printf format
    ''' specifiers.
    ''' Formatting specifiers can vary the minimum width, number of places displayed, etc.
    ''' 
    ''' Format string syntax is:
    '''   %[flags][width][.precision][length]character
    ''' 
    ''' Characters must be one of:
    ''' 
    '''    d or i: Signed decimal integer (%d, %5d, %05d, %-5d, %+5d)
    '''    x or X or h or H: Unsigned hexadecimal (%x change all alpha lower, %X to All alpha upper)
    '''    o: Unsigned octal
    '''    s: String of characters
    '''    f: (not width or precision set) 6 decimals (%f, %.2f)
    ''' 
    '''  So the following will all display "myVal = 45".
    '''     printf("myVal = %d",45)
    '''     printf("myVal = %5d",45)
    '''     printf("myVal = %05d",45)
    '''     printf("myVal = %-5d",45)
    '''     printf("myVal = %+5d",45)
    ''' 
    '''   This is the same as the format strings used in C functions printf() and wprintf(). 
    '''   Additional formatting characters d, h, x, X, o are not used.
    '''   The formatting specifiers must be of the form:
    ''' 
    '''   %[flags][width][.precision][size]specifier
    ''' 
    '''  each optional and can consist of the following values:
    ''' 
    '''   Flags   Meaning                                              Default
    '''   -       Left align the result within the given field width.  Right align
    '''   +       Use a sign (+ or -) to prefix the output value       Only negative
    '''           if it is a signed type.                              signed values
    '''   0       If width is prefixed with 0, zeros are prefixed      Blank
    '''           to the value.
    '''   blank   Use a blank to prefix the output value if it is      No blank
    '''           signed and positive. The blank is ignored if both
    '''           the blank and + flags appear.
    '''   #       Used with o, x, or X        Nothing is printed
    '''           specifiers.                 that is used with               
    '''                                       zero, 0x is prefixed to
    '''                                       the output value when the
    '''                                       x or X specifier is used.
    '''  
    '''   Width            A nonnegative decimal integer controlling           Default is
    '''   Specification    the minimum number of characters printed.           0
    ''' 
    '''   .Precision       Specifies the number of digits after                Default is 6 for
    '''                    the decimal point for the e, E, f, and F            floating-point data.
    '''                    specifiers.
    '''                    For the g and G specifiers, precision
    '''                    specifies the number of significant
    '''                    digits printed.
    '''                    For s and S, specifies the maximum
    '''                    number of characters printed.
    ''' 
    '''   Size       h Short integer                   Int16 or UInt16
    '''              l Long integer                    Int32 or Uint32
    '''              L Long double                     
    ''' 
    '''   A double quote cannot be used in the formatstring between the format
    '''   characters " and ", even if preceeded with the escape character \.
    ''' 
    ''' The formatting options apply to each individual data value.
    ''' So the following will all display "myVal = xxxx,yyyy".
    ''' 
    '''  MsgBox(sprint("myVal = %5d,%+6d",45, 70))
    '''  MsgBox(sprint("myVal = %5d,%+6d",45, -70))
    '''  MsgBox(sprint("myVal = %05d,%+06d",45, -70))
    '''  MsgBox(sprint("myVal = %+05d,%+06d",45, -70))
    '''  MsgBox(sprint("myVal = %-05d,%+06d",45, -70))
    ''' 
    '''   '
    '''   '                                                       Right align the result within the given field width.
    '''  Leading zeros are padded on the property values or toString() output to meet the width requirements.
    ''' </param>
    ''' <param name="values"></param>
    ''' <returns>Formatted string.</returns>
    Public Function sprintf(ByVal formatstring As String, ParamArray values() As Object) As String
        Static fmtstr() As Char = {"d"c, "i"c, "h"c, "x"c, "H"c, "X"c, "o"c, "s"c, "f"c}

        ' Each '%' starts a new piece. Piece n holds the specifier and trailing text for values(n
        ' - 1), and s(0) is the literal text before the first '%'.
        Dim s() As String = formatstring.Split(New Char() {"%"c})
        Dim t, u, u2 As String
        Dim n, i, j, k, m As Integer
        Dim fmtchar As Char
        Dim flags As String
        Dim leftalign As Boolean
        Dim fillchar As Char
        Dim width As Integer
        Dim precision As Integer
        Dim splitstr As String
        Dim add As String
        Dim d0 As String
        Dim s1 As String
        Dim pluswith As Boolean

        If s.Length < 2 Then Return formatstring
        u = s(0)
        Dim lenvalues As Integer = Math.Min(s.Length, UBound(values) + 2)
        For n = 1 To lenvalues - 1
            splitstr = s(n)
            'start on legal command format characters
            k = 1000000
            j = -1
            ' The specifier letter is the earliest of fmtstr's letters in the piece. Everything
            ' before it is treated as flags, width and precision.
            For i = 0 To fmtstr.Length - 1
                m = splitstr.IndexOf(fmtstr(i))
                If m >= 0 Then
                    If k > m Then
                        j = i
                        k = m
                    End If
                End If
            Next
            ' If any piece has no recognised letter, the whole format string is returned
            ' unformatted, discarding values already inserted.
            If j < 0 Then Return formatstring
            fmtchar = fmtstr(j)
            flags = Nothing
            pluswith = False
            ' leftalign True pads on the left, which right-aligns the value. The '-' flag turns it
            ' False, so the value is padded on the right.
            leftalign = True
            fillchar = " "c
            width = 1
            precision = -1
            If k > 0 Then
                flags = splitstr.Substring(0, k)
                pluswith = flags.Contains("+")
                leftalign = Not flags.Contains("-")
                s1 = flags.Replace("+", "").Replace("-", "").Replace(" ", "").Replace("#", "")
                If s1.StartsWith("0") Then fillchar = "0"c
                ' Width and precision come from one number: "8.3" gives width 8 and precision 3.
                If s1 <> "" Then width = Math.Floor(Val(s1))
                ' One position is taken off the width, where there is one, to leave room for the '+'
                ' sign added later.
                If pluswith AndAlso width > 0 Then width -= 1
                If s1.Contains(".") Then precision = CInt(s1.Substring(s1.IndexOf("."c) + 1))
            End If
            t = splitstr.Substring(k + 1)
            'format value
            u2 = ""
            add = ""
            Select Case fmtchar
                Case "d", "i"
                    ' Integers are formatted from their absolute value, and the sign is handled
                    ' further down.
                    Dim l As Long = Math.Abs(CLng(values(n - 1)))
                    u2 = l.ToString()
                Case "h", "x", "H", "X"
                    u2 = Hex(CLng(values(n - 1)))
                    If fmtchar = "x" OrElse fmtchar = "h" Then u2 = u2.ToLower
                    ' The '#' flag adds "0x" for x/X and the Visual Basic style "&h" for h/H.
                    If flags IsNot Nothing AndAlso flags.Contains("#") Then
                        Select Case fmtchar
                            Case "x", "X"
                                add = "0x"
                            Case "h", "H"
                                add = "&h"
                        End Select
                    End If
                Case "o"
                    u2 = Oct(CInt(values(n - 1)))
                Case "s"
                    u2 = CStr(values(n - 1))
                Case "f"
                    'float values
                    If flags Is Nothing Then
                        Dim d As Double = Math.Abs(CDbl(values(n - 1)))
                        ' Without flags a float gets six decimals, e.g. 3.14159265 gives
                        ' "3.141593".
                        u2 = d.ToString("0.000000")
                    Else
                        d0 = "0."
                        If precision > 0 Then
                            i = CInt(flags.Substring(flags.IndexOf("."c) + 1))
                            ' Precision p builds the custom format "0." followed by p zeros, e.g.
                            ' ".2" gives "0.00".
                            d0 &= Space(precision).Replace(" "c, "0"c)
                        ElseIf precision < 0 Then
                            ' With no precision given, six decimals as without flags.
                            d0 = "0.000000"
                        End If
                        Dim d As Double = Math.Abs(CDbl(values(n - 1)))
                        u2 = d.ToString(d0)
                    End If
            End Select
            'add leading "0"
            If fillchar = "0"c Then u2 = u2.PadLeft(width, fillchar)
            'add 0x if required
            u2 = add & u2
            If k > 0 OrElse "dif".Contains(fmtchar) Then
                ' A String value skips the sign checks, because the late-bound comparison with 0
                ' below would try to convert the text to a number.
                If values(n - 1).GetType.Name = "String" Then GoTo skip
                'Add -ve sign for -ve numberse
                If values(n - 1) < 0 Then
                    u2 = "-" & u2
                ElseIf pluswith AndAlso CDbl(values(n - 1)) >= 0 Then
                    u2 = "+" & u2
                End If
            End If
skip:
            ' Width defaults to 1, so space padding only has an effect when a width is given.
            If fillchar <> "0"c Then
                If leftalign Then
                    u2 = u2.PadLeft(width)
                Else
                    u2 = u2.PadRight(width)
                End If
            End If
            u = u & u2 & t
        Next
        ' Escapes are replaced only after every value is inserted, so escape sequences inside %s
        ' string values are converted too. "\p" is how a literal percent sign is written, because
        ' every real '%' in the format string starts a new piece when it is split.
        Static fmts1() As String = {"\a",
                                                                        "\b",
                                                                        "\f",
                                                                        "\n",
                                                                        "\c",
                                                                        "\t",
                                                                        "\v",
                                                                        "\p"}
        Static fmts2() As String = {ChrW(7),
                                                  ChrW(8),
                                                  ChrW(12),
                                                  ChrW(13) & ChrW(10),
                                                  ChrW(13),
                                                  ChrW(9),
                                                  ChrW(11),
                                                  "%"}

        For n = 0 To fmts1.Length - 1
            If u.Contains(fmts1(n)) Then u = u.Replace(fmts1(n), fmts2(n))
        Next
        Return u
    End Function


    ''' <summary>
    ''' Write formatted data to the debug data stream
    ''' </summary>
    ''' <param name="formatstring">Format string 
    ''' beginning with "%" specifying the format characters
    ''' The formatting specifiers must be of the form:
    ''' 
    ''' %[flags][width][.precision][size]specifier
    ''' 
    ''' each optional and can consist of the following values:
    ''' <list type="tabular">
    ''' <listheader>
    ''' <term>Flags</term><description>Meaning</description>
    ''' <Term>Default</Term>
    ''' </listheader>
    ''' <item>
    ''' <term>-</term><description>Left align the result within the given field width.</description>
    ''' <term>Right align</term>
    ''' </item>
    ''' <item>
    ''' <term>+</term>
    ''' <description>Use a sign (+ or -) to prefix the output value 
    ''' if it is a signed type.</description>
    ''' <term>Only negative signed values</term>
    ''' </item>
    ''' <item>
    ''' <term>0</term><description>If width is prefixed with 0, zeros are prefixed 
    ''' to the value.</description>
    ''' <term>Blank</term>
    ''' </item>
    ''' <item>
    ''' <term>Blank (" ")</term><description>Use a blank to prefix the output value if it is 
    ''' signed and positive. The blank is ignored if both 
    ''' the blank And + flags appear.</description>
    ''' <term>No Blank</term>
    ''' </item>
    ''' <item>
    ''' <term>#</term><description>Used with o, x, Or X 
    ''' specifiers.</description>
    ''' <term>Nothing Is printed. 
    ''' that Is used with Zero, 0x Is prefixed to 
    ''' the output value when the 
    ''' x or X specifier Is used</term> 
    ''' </item>
    ''' <item>
    ''' <term>width</term><description>A nonnegative decimal integer controlling 
    ''' the minimum number of characters printed.</description>
    ''' <term>Default Is 0</term>
    ''' </item>
    ''' <item>''' <term>.precision</term><description>Specifies the number of digits after 
    ''' the decimal point for the e, E, f, And F 
    ''' specifiers. 
    ''' For the g And G specifiers, precision 
    ''' specifies the number of significant 
    ''' digits printed. 
    ''' For s And S, specifies the maximum 
    ''' number of characters printed.</description>
    ''' <term>Default Is 6 for floating-point data.</term>
    ''' </item>
    ''' <item>
    ''' <term>size</term>
    ''' <description><list type="tabular">
    ''' <item><term>h</term><description>Short integer    </description><term>Int16 Or UInt16</term></item>
    ''' <item><term>l</term><description>Long integer         </description><term>Int32 Or Uint32 </term></item>
    ''' <item><term>L</term><description>Long double          </description><term>           </term></item>
    ''' </list></description>
    ''' <term>            </term>
    ''' </item>
    ''' </list>
    ''' A double quote cannot be used in the formatstring between the format 
    ''' characters " and ", even if preceeded with the escape character \.
    ''' 
    ''' The formatting options apply to each individual data value.
    ''' So the following will all display "myVal = xxxx,yyyy".
    ''' 
    ''' printf("myVal = %5d,%+6d",45, 70)
    ''' printf("myVal = %5d,%+6d",45, -70)
    ''' printf("myVal = %05d,%+06d",45, -70)
    ''' printf("myVal = %+05d,%+06d",45, -70)
    ''' printf("myVal = %-05d,%+06d",45, -70)
    ''' 
    '''                                                        Right align the result within the given field width.
    '''Leading zeros are padded on the property values Or toString() output to meet the width requirements. 
    ''' </param>
    ''' <param name="data">list of data values to write to the format. values may include
    ''' strings, numbers, boolean or even Objects
    ''' </param>
    Public Sub printf(ByVal formatstring As String, ParamArray data() As Object)
        ' Debug.Print only runs when the DEBUG symbol is defined, so in a release build this call,
        ' including the sprintf formatting, is dropped. The data array is passed on as sprintf's
        ' values array itself, not wrapped as a single element.
        Debug.Print(sprintf(formatstring, data))
    End Sub
End Module
