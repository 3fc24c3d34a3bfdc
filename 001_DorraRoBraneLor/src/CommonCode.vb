Option Explicit On
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Public Class TextClass
	''' <summary>
	''' Counts display width: each character whose Asc code exceeds 255 adds one to the plain
	''' length, so two ASCII letters plus one wide character give 3 + 1 = 4; empty input returns 0.
	''' </summary>
	Public Shared Function Length(ByVal Str As String) As Integer
		Dim s As String, C As Char, L As Integer, C1 As Integer
		s = "例子"
		If Str = "" Then
			Length = 0
		Else
			L = Str.Length
			' The two-character literal measures 2 only when the source text was read with its
			' wide characters intact; otherwise wide counting is skipped and the plain length is
			' returned.
			If s.Length = 2 Then
				For Each C In Str
					C1 = Asc(C)
					' Asc can return negative codes for double-byte characters; adding 65536 moves
					' them into the 0 to 65535 range before the comparison.
					If C1 < 0 Then C1 = C1 + 65536
					If C1 > 255 Then L = L + 1
				Next C
			Else
				L = Str.Length
			End If
			Return L
		End If
	End Function
	''' <summary>
	''' Truncates by the same width rule, with wide characters counting 2, and appends "..." only
	''' when the width exceeds Length; "abcd" with Length 3 stops at the fourth character and
	''' returns "abc...", while strings that fit come back unchanged.
	''' </summary>
	Public Shared Function Left(ByVal Str As String, ByVal Length As Integer) As String
		Dim L As Integer, c As Char, ci As Integer, c2 As Integer
		L = 0 : ci = 0 : c2 = 0
		For Each c In Str
			L = Math.Abs(Asc(c))
			If L > 255 Then
				c2 += 2
			Else
				c2 += 1
			End If
			If c2 > Length Then
				Str = Str.Substring(0, ci) & "..."
				Exit For
			End If
			ci += 1
		Next c
		Return Str
	End Function
	''' <summary>
	''' True only for a non-empty run of digit characters that parses as an Int32 other than zero,
	''' so "0" and values beyond the Int32 range return False, while "007" returns True.
	''' </summary>
	Public Shared Function IsNumeric(ByVal Str As String) As Boolean
		Dim C As Char, OK As Boolean, N As Integer
		OK = True
		If Str = "" Then
			OK = False
		Else
			For Each c In Str
				If Not Char.IsNumber(c) Then OK = False : Exit For
			Next c
			If OK = True Then If Not Int32.TryParse(Str, N) OrElse N = 0 Then OK = False
		End If
		IsNumeric = OK
	End Function
	''' <summary>
	''' Builds i spaces and swaps each for Cshr; an i of 0 returns an empty string.
	''' </summary>
	Public Shared Function Strings(ByVal Cshr As Char, ByVal i As Integer) As String
		Dim Tstr As String
		tstr = Space(i)
		Strings = Replace(Tstr, " ", Cshr)
	End Function
	''' <summary>
	''' Masks each word of a pipe-separated list with asterisks of the same length, matching without
	''' regard to case, so "bad|ugly" turns "BAD day" into "*** day".
	''' </summary>
	Public Shared Function ChkBadWords(ByVal fString As String, ByVal BadWords As String) As String
		Dim ArrErrWord() As String, F As Integer
		If Not (IsDBNull(BadWords) Or BadWords = "") Then
			If InStr(badWords, "|") = 0 Then
				fString = Replace(fString, badWords, Strings("*", Len(badWords)), 1, , vbTextCompare)
			Else
				ArrErrWord = Split(BadWords, "|")
				For F = 0 To UBound(ArrErrWord)
					fString = Replace(fString, ArrErrWord(F), Strings("*", Len(ArrErrWord(F))), 1, , vbTextCompare)
				Next
			End If
		End If
		ChkBadWords = fString
	End Function
	Public Shared Function HTMLEnCode(ByVal fString As String) As String
		If IsDBNull(fString) Or fString = "" Then
			HTMLEnCode = ""
		Else
			fString = Replace(fString, ">", "&gt;")
			fString = Replace(fString, "<", "&lt;")
			' Spaces are replaced before the break markup is added, so the spaces inside "</P><P>
			' " and "<BR> " are not turned into &nbsp;.
			fString = Replace(fString, " ", "&nbsp;")

			fString = Replace(fString, vbTab, "&nbsp;")

			fString = Replace(fString, Chr(34), "&quot;")
			fString = Replace(fString, Chr(39), "&#39;")
			' Carriage returns are removed first so that CRLF pairs become single line feeds; a
			' double line feed then becomes a paragraph break before the remaining single feeds
			' become <BR>, e.g. "a\r\n\r\nb" gives "a</P><P> b".
			fString = Replace(fString, Chr(13), "")
			fString = Replace(fString, Chr(10) & Chr(10), "</P><P> ")
			fString = Replace(fString, Chr(10), "<BR> ")
			HTMLEnCode = fString
		End If
	End Function
	''' <summary>
	''' Drops NUL characters and doubles single quotes for use inside a quoted SQL literal, e.g.
	''' O'Neil becomes O''Neil.
	''' </summary>
	Public Shared Function CheckStr(ByVal Str As String) As String
		If Str = "" Or IsDBNull(Str) Then
			CheckStr = ""
			Exit Function
		End If
		Str = Replace(Str, Chr(0), "")
		CheckStr = Replace(Str, "'", "''")
	End Function
	''' <summary>
	''' Converts bracket tag markup in CodeStr to HTML through an ordered chain of case-insensitive
	''' regex replacements; PostType True also enables the media tags.
	''' </summary>
	Public Shared Function UBB(ByVal CodeStr As String, ByVal PostType As Boolean) As String
		Dim RegTemp As New RegExp
		RegTemp.Global = True : RegTemp.IgnoreCase = True
		UBB = CodeStr
		If UBB = "" Or IsDBNull(UBB) Then Exit Function
		'=====================================================
		RegTemp.Pattern = "(javascript)"
		' Script-related keywords are rewritten into italic, entity-encoded forms before any tag
		' is expanded, so the later templates that emit onload="javascript:..." and value=
		' parameters keep those words as written.
		UBB = RegTemp.Replace(UBB, "<I>&#106avascript</I>")
		RegTemp.Pattern = "(jscript:)"
		UBB = RegTemp.Replace(UBB, "<I>&#106script:</I>")
		RegTemp.Pattern = "(js:)"
		UBB = RegTemp.Replace(UBB, "<I>&#106s:</I>")
		RegTemp.Pattern = "(value)"
		UBB = RegTemp.Replace(UBB, "<I>&#118alue</I>")
		RegTemp.Pattern = "(about:)"
		UBB = RegTemp.Replace(UBB, "<I>about&#58</I>")
		RegTemp.Pattern = "(file:)"
		UBB = RegTemp.Replace(UBB, "<I>file&#58</I>")
		RegTemp.Pattern = "(document.cookie)"
		UBB = RegTemp.Replace(UBB, "<I>documents&#46cookie</I>")
		RegTemp.Pattern = "(vbscript:)"
		UBB = RegTemp.Replace(UBB, "<I>&#118bscript:</I>")
		RegTemp.Pattern = "(vbs:)"
		UBB = RegTemp.Replace(UBB, "<I>&#118bs:</I>")
		RegTemp.Pattern = "(on(mouse|exit|error|click|key|(?<=\bon)\w+(?=\s*=)))"
		' $2 keeps the text after "on", so onclick becomes an italic "&#111nclick"; the lookbehind
		' branch catches any other on-word followed by an equals sign.
		UBB = RegTemp.Replace(UBB, "<I>&#111n$2</I>")

		'=======================================
		RegTemp.Pattern = "\[IMG\](http|https|ftp):\/\/(.[^\[]*)\[\/IMG\]"
		' Captures such as (.[^\[]*) accept no '[' after their first character, so a tag matches
		' only once the tags nested inside it have already been converted.
		UBB = RegTemp.Replace(UBB, "<a onfocus=this.blur() href=""$1://$2"" target=_blank><IMG SRC=""$1://$2"" border=0 alt=按此在新窗口浏览图片 onload=""javascript:if(this.width>screen.width-333)this.width=screen.width-333""></a>")
		RegTemp.Pattern = "\[UPLOAD=(gif|jpg|jpeg|bmp|png)\](.[^\[]*)(gif|jpg|jpeg|bmp|png)\[\/UPLOAD\]"
		' In [UPLOAD=jpg]pic/a.jpg[/UPLOAD], $1 is jpg from the opening tag and $2 is "pic/a.", so
		' the link is rebuilt as $2$1, giving pic/a.jpg.
		UBB = RegTemp.Replace(UBB, "<br><IMG SRC=""images/files/$1.gif"" border=0>此主题相关图片如下：<br><A HREF=""$2$1"" TARGET=_blank><IMG SRC=""$2$1"" border=0 alt=按此在新窗口浏览图片 onload=""javascript:if(this.width>screen.width-333)this.width=screen.width-333""></A>")
		RegTemp.Pattern = "\[UPLOAD=(.[^\[]*)\](.[^\[]*)\[\/UPLOAD\]"
		' Any other UPLOAD type falls through to a plain download link with an icon named after
		' its type.
		UBB = RegTemp.Replace(UBB, "<br><IMG SRC=""images/files/$1.gif"" border=0> <a href=""$2"">点击浏览该文件</a>")
		'=====================================================
		'只有帖子处理以下代码
		If PostType = True Then
			' Width and height are optional digits: [DIR=320,240]x[/DIR] yields width=320
			' height=240, while [DIR]x[/DIR] leaves both attributes empty; QT, MP and RM read them
			' the same way.
			RegTemp.Pattern = "\[DIR=*([0-9]*),*([0-9]*)\](.[^\[]*)\[\/DIR]"
			UBB = RegTemp.Replace(UBB, "<object classid=clsid:166B1BCA-3F9C-11CF-8075-444553540000 codebase=http://download.macromedia.com/pub/shockwave/cabs/director/sw.cab#version=7,0,2,0 width=$1 height=$2><param name=src value=$3><embed src=$3 pluginspage=http://www.macromedia.com/shockwave/download/ width=$1 height=$2></embed></object>")
			RegTemp.Pattern = "\[QT=*([0-9]*),*([0-9]*)\](.[^\[]*)\[\/QT]"
			UBB = RegTemp.Replace(UBB, "<embed src=$3 width=$1 height=$2 autoplay=true loop=false controller=true playeveryframe=false cache=false scale=TOFIT bgcolor=#000000 kioskmode=false targetcache=false pluginspage=http://www.apple.com/quicktime/>")
			RegTemp.Pattern = "\[MP=*([0-9]*),*([0-9]*)\](.[^\[]*)\[\/MP]"
			UBB = RegTemp.Replace(UBB, "<object align=middle classid=CLSID:22d6f312-b0f6-11d0-94ab-0080c74c7e95 class=OBJECT id=MediaPlayer width=$1 height=$2 ><param name=ShowStatusBar value=-1><param name=Filename value=$3><embed type=application/x-oleobject codebase=http://activex.microsoft.com/activex/controls/mplayer/en/nsmp2inf.cab#Version=5,1,52,701 flename=mp src=$3  width=$1 height=$2></embed></object>")
			RegTemp.Pattern = "\[RM=*([0-9]*),*([0-9]*)\](.[^\[]*)\[\/RM]"
			UBB = RegTemp.Replace(UBB, "<OBJECT classid=clsid:CFCDAA03-8BE4-11cf-B84B-0020AFBBCCFA class=OBJECT id=RAOCX width=$1 height=$2><PARAM NAME=SRC VALUE=$3><PARAM NAME=CONSOLE VALUE=Clip1><PARAM NAME=CONTROLS VALUE=imagewindow><PARAM NAME=AUTOSTART VALUE=0></OBJECT><br><OBJECT classid=CLSID:CFCDAA03-8BE4-11CF-B84B-0020AFBBCCFA height=32 id=video2 width=$1><PARAM NAME=SRC VALUE=$3><PARAM NAME=AUTOSTART VALUE=0><PARAM NAME=CONTROLS VALUE=controlpanel><PARAM NAME=CONSOLE VALUE=Clip1></OBJECT>")

			RegTemp.Pattern = "(\[FLASH\])(.[^\[]*)(\[\/FLASH\])"
			' Flash content is shown at a fixed 500 by 400, with a link that opens it in a new
			' window.
			UBB = RegTemp.Replace(UBB, "<a href=""$2"" TARGET=_blank><IMG " & _
			  "SRC=pic/swf.gif border=0 alt=点击开新窗口欣赏该FLASH动画! " & _
			"height=16 width=16>[全屏欣赏]</a><br><OBJECT codeBase=" & _
			"http://download.macromedia.com/pub/shockwave/cabs/flash/swflash." & _
			"cab#version=4,0,2,0 classid=clsid:D27CDB6E-AE6D-11cf-96B8-444553" & _
		   "540000 width=500 height=400><PARAM NAME=movie VALUE=""$2"">" & _
			  "<PARAM NAME=quality VALUE=high><embed src=""$2"" " & _
			"quality=high pluginspage='http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash' type='application/x-shockwave-flash' width=500 height=400>$2</embed></OBJECT>")

		End If

		'=====================================================
		RegTemp.Pattern = "(\[URL\])(.[^\[]*)(\[\/URL\])"
		UBB = RegTemp.Replace(UBB, "<A HREF=""$2"" TARGET=_blank>$2</A>")
		RegTemp.Pattern = "(\[URL=(.[^\[]*)\])(.[^\[]*)(\[\/URL\])"
		' The = form shows its own caption ($3) and links to $2, while the plain form above uses
		' the address as the link text.
		UBB = RegTemp.Replace(UBB, "<A HREF=""$2"" TARGET=_blank>$3</A>")

		RegTemp.Pattern = "(\[EMAIL\])(\S+\@.[^\[]*)(\[\/EMAIL\])"
		' The address must contain @ after a run of non-space characters, or the tag stays as
		' text.
		UBB = RegTemp.Replace(UBB, "<A HREF=""mailto:$2"">$2</A>")
		RegTemp.Pattern = "(\[EMAIL=(\S+\@.[^\[]*)\])(.[^\[]*)(\[\/EMAIL\])"
		UBB = RegTemp.Replace(UBB, "<A HREF=""mailto:$2"" TARGET=_blank>$3</A>")
		'=====================================================
		RegTemp.Pattern = "^((http|https|ftp|rtsp|mms):(\/\/|\\\\)[A-Za-z0-9\./=\?%\-&_~`@[\]\':+!]+)"
		' Because RegExp maps Global to Multiline, ^ and $ here match at every line start and end,
		' so bare addresses at the edges of lines get linked.
		UBB = RegTemp.Replace(UBB, "<a target=_blank href=$1>$1</a>")
		RegTemp.Pattern = "((http|https|ftp|rtsp|mms):(\/\/|\\\\)[A-Za-z0-9\./=\?%\-&_~`@[\]\':+!]+)$"
		UBB = RegTemp.Replace(UBB, "<a target=_blank href=$1>$1</a>")
		RegTemp.Pattern = "([^>=""])((http|https|ftp|rtsp|mms):(\/\/|\\\\)[A-Za-z0-9\./=\?%\-&_~`@[\]\':+!]+)"
		' The preceding character must not be >, = or a double quote, so addresses already inside
		' href="..." or in link text made above are left alone.
		UBB = RegTemp.Replace(UBB, "$1<a target=_blank href=$2>$2</a>")
		RegTemp.Pattern = "([^(http://|http:\\)])((www|cn)[.](\w)+[.]{1,}(net|com|cn|org|cc)(((\/[\~]*|\\[\~]*)(\w)+)|[.](\w)+)*(((([?](\w)+){1}[=]*))*((\w)+){1}([\&](\w)+[\=](\w)+)*)*)"
		UBB = RegTemp.Replace(UBB, "$1<a target=_blank href=http://$2>$2</a>")
		'=====================================================
		RegTemp.Pattern = "\[HTML\](.[^\[]*)\[\/HTML\]"
		UBB = RegTemp.Replace(UBB, "<fieldset><legend>程序代码</legend><table width=100% cellpadding=5 cellspacing=1 border=0><TR><TD BGCOLOR=#FCFCFC STYLE=""COLOR:#666666"">$1</TD></TR></table></fieldset>")
		RegTemp.Pattern = "\[code\](.[^\[]*)\[\/code\]"
		UBB = RegTemp.Replace(UBB, "<fieldset><legend>程序代码</legend><table width=100% cellpadding=5 cellspacing=1 border=0><TR><TD BGCOLOR=#FCFCFC STYLE=""COLOR:#666666"">$1</TD></TR></table></fieldset>")
		'=====================================================
		RegTemp.Pattern = "\[color=(.[^\[]*)\](.[^\[]*)\[\/color\]"
		UBB = RegTemp.Replace(UBB, "<font color=$1>$2</font>")
		RegTemp.Pattern = "\[face=(.[^\[]*)\](.[^\[]*)\[\/face\]"
		UBB = RegTemp.Replace(UBB, "<font face=$1>$2</font>")
		RegTemp.Pattern = "\[align=(center|left|right)\](.*)\[\/align\]"
		' align, QUOTE, fly and move use greedy (.*), which stops at a line break but runs to the
		' last closing tag on that line, so for a nested pair of the same tag the inner tags stay
		' as text.
		UBB = RegTemp.Replace(UBB, "<div align=$1>$2</div>")

		RegTemp.Pattern = "\[QUOTE\](.*)\[\/QUOTE\]"
		UBB = RegTemp.Replace(UBB, "<table style=""width:100%"" cellpadding=5 cellspacing=1 class=tableborder1><TR><TD class=#F4F1CA width=""100%"">$1</td></tr></table><br>")
		RegTemp.Pattern = "\[fly\](.*)\[\/fly\]"
		UBB = RegTemp.Replace(UBB, "<marquee width=90% behavior=alternate scrollamount=3>$1</marquee>")
		RegTemp.Pattern = "\[move\](.*)\[\/move\]"
		UBB = RegTemp.Replace(UBB, "<MARQUEE scrollamount=3>$1</marquee>")
		RegTemp.Pattern = "\[SHADOW=*([0-9]*),*(#*[a-z0-9]*),*([0-9]*)\](.[^\[]*)\[\/SHADOW]"
		' [SHADOW=200,#ff0000,3]text[/SHADOW] maps to a table width of 200, shadow color #ff0000
		' and strength 3; GLOW reads its three values the same way.
		UBB = RegTemp.Replace(UBB, "<table width=$1 ><tr><td style=""filter:shadow(color=$2, strength=$3)"">$4</td></tr></table>")
		RegTemp.Pattern = "\[GLOW=*([0-9]*),*(#*[a-z0-9]*),*([0-9]*)\](.[^\[]*)\[\/GLOW]"
		UBB = RegTemp.Replace(UBB, "<table width=$1 ><tr><td style=""filter:glow(color=$2, strength=$3)"">$4</td></tr></table>")
		'=====================================================
		RegTemp.Pattern = "\[i\](.[^\[]*)\[\/i\]"
		' i runs before u and b, so [b][i]x[/i][/b] converts fully, while [i][b]x[/b][/i] keeps
		' its outer tags because the i pattern meets '[' before [/i].
		UBB = RegTemp.Replace(UBB, "<i>$1</i>")
		RegTemp.Pattern = "\[u\](.[^\[]*)(\[\/u\])"
		UBB = RegTemp.Replace(UBB, "<u>$1</u>")
		RegTemp.Pattern = "\[b\](.[^\[]*)(\[\/b\])"
		UBB = RegTemp.Replace(UBB, "<b>$1</b>")
		' Only a single digit from 1 to 9 is accepted as a size.
		RegTemp.Pattern = "\[size=([1-9])\](.[^\[]*)\[\/size\]"
		UBB = RegTemp.Replace(UBB, "<font size=$1>$2</font>")
		' Removes empty italic pairs from the result.
		UBB = Replace(UBB, "<I></I>", "")
	End Function
End Class
''' <summary>
''' Wraps System.Text.RegularExpressions behind a script-style object with Pattern, IgnoreCase and
''' Global settings.
''' </summary>
Public Class RegExp
	Private _IgnoreCase As Boolean = False
	Private _Global As Boolean = False
	Private _Pattern As String
	Public Property Pattern() As String
		Get
			Return (_Pattern)
		End Get
		Set(ByVal value As String)
			_Pattern = value
		End Set
	End Property
	Public Property IgnoreCase() As Boolean
		Get
			Return (_IgnoreCase)
		End Get
		Set(ByVal value As Boolean)
			_IgnoreCase = value
		End Set
	End Property
	Public Property [Global]() As Boolean
		Get
			Return (_Global)
		End Get
		Set(ByVal value As Boolean)
			_Global = value
		End Set
	End Property
	''' <summary>
	''' The shared Regex.Replace always replaces every match, so Global never limits the count; the
	''' pattern is passed as a string on each call.
	''' </summary>
	Public Function Replace(ByVal Str As String, ByVal Reps As String) As String
		Dim RegOptions As System.Text.RegularExpressions.RegexOptions = GetSelectRegOption()
		Return (System.Text.RegularExpressions.Regex.Replace(Str, _Pattern, Reps, RegOptions))
	End Function
	''' <summary>
	''' IgnoreCase maps to RegexOptions.IgnoreCase and Global to Multiline; with neither set, the
	''' result is RegexOptions.None.
	''' </summary>
	Private Function GetSelectRegOption() As System.Text.RegularExpressions.RegexOptions
		Dim SelectRegOption As System.Text.RegularExpressions.RegexOptions
		If _IgnoreCase Then
			SelectRegOption = System.Text.RegularExpressions.RegexOptions.IgnoreCase
		End If
		If _Global Then
			SelectRegOption = System.Text.RegularExpressions.RegexOptions.Multiline Or SelectRegOption
		End If
		Return (SelectRegOption)
	End Function
End Class
