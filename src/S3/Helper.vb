' Collects stateless helpers for an S3 client: Windows shell and registry lookups that produce
' display text, size strings, icons and the time zone bias; conversions between hex ETags and
' Base64 digests, between text and Base64, and from dates to formatted strings; a table mapping
' file extensions to MIME content types; and the building of an expiring, HMAC-SHA1-signed GET
' URL. The class holds no fields, so the methods share no state and may be called in any order.
' The registry display lookups swallow their own exceptions and fall back to built-in English
' text. The conversion and signing methods instead let malformed input throw to the caller.
Imports System.Text
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.IO
Imports System.Web
Imports System.Security.Cryptography


Namespace S3

''' <summary>
''' Has no fields and no constructor logic, so each method depends only on its arguments and on the
''' machine's registry and shell. An instance is needed only to reach the methods, since every one
''' of them is an instance member.
''' </summary>
Public Class Helper

    ''' <summary>
    ''' Auto lets the platform choose the Unicode or ANSI entry point of the shell function. The
    ''' caller supplies a StringBuilder, and its capacity is passed as the buffer size in
    ''' characters.
    ''' </summary>
    Private Declare Auto Function StrFormatByteSize Lib "shlwapi" (ByVal fileSize As Int64, ByVal buffer As StringBuilder, ByVal bufferSize As Int32) As Int64

    ''' <summary>
    ''' Passes the 256-character capacity as the buffer size and reads the formatted text back from
    ''' the builder, discarding the function's own return value. The wording, units and decimal
    ''' separator come from the shell and follow the user's locale, so 1200 bytes shows as about
    ''' 1.17 KB.
    ''' </summary>
    <System.Security.SecurityCritical>
    Public Function FormatByteSize(ByVal MySize As Long) As String
        Dim MyBuilder As New StringBuilder(256)
        StrFormatByteSize(MySize, MyBuilder, MyBuilder.Capacity)
        Return MyBuilder.ToString()
    End Function

    ''' <summary>
    ''' Reads the unnamed default value of the HKEY_CLASSES_ROOT\Directory key, which holds the
    ''' shell's name for folders. Any failure, such as a missing key leaving ClassRegKey as Nothing
    ''' so that GetValue throws, is swallowed by the empty Catch and leaves the text empty.
    ''' </summary>
    Public Function GetDisplayTypeForFolder() As String
        Dim strDisplayType As String = ""
        Try
            Dim ClassRegKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Directory", False)
            strDisplayType = ClassRegKey.GetValue("")
            ClassRegKey.Close()
        Catch ex As Exception
        End Try
        ' GetValue returns Nothing when the default value is absent, and VB compares Nothing as
        ' equal to an empty string. Both a missing value and an empty value therefore fall back to
        ' the English text.
        If strDisplayType = "" Then
            strDisplayType = "File Folder"
        End If
        Return strDisplayType
    End Function

    ''' <summary>
    ''' Resolves the description in two registry hops: the extension key's default value names a
    ''' class key, and that class key's default value is the description. The extension is expected
    ''' with its leading dot, as in ".pdf", because extension keys are named that way and because
    ''' the fallback below drops the first character.
    ''' </summary>
    Public Function GetDisplayTypeForFile(ByVal FileExtension As String) As String
        Dim strDisplayType As String = ""
        Try
            Dim ClassRegKey As RegistryKey
            ClassRegKey = Registry.ClassesRoot.OpenSubKey(FileExtension, False)
            ' A missing extension key yields Nothing, and the lookup stops with the description
            ' still empty.
            If IsNothing(ClassRegKey) = False Then
                Dim strClass As String = ClassRegKey.GetValue("")
                ' The extension key is closed before the class name is used, so at most one key is
                ' open at a time.
                ClassRegKey.Close()
                If IsNothing(strClass) = False Then
                    ' If the named class key does not exist, ClassRegKey is Nothing and GetValue
                    ' throws, and the Catch leaves the description empty. The same path is taken
                    ' when FileExtension is Nothing, because OpenSubKey rejects a null name.
                    ClassRegKey = Registry.ClassesRoot.OpenSubKey(strClass, False)
                    strDisplayType = ClassRegKey.GetValue("")
                    ClassRegKey.Close()
                End If
            End If
        Catch ex As Exception
        End Try
        ' Runs only when the registry gave nothing. An empty or Nothing extension becomes the
        ' generic word "File". Otherwise the first character is cut and the rest uppercased, so
        ' ".pdf" gives "PDF File".
        If strDisplayType = "" Then
            If FileExtension = "" Then
                strDisplayType = "File"
            Else
                FileExtension = Right(FileExtension, Len(FileExtension) - 1)
                strDisplayType = UCase(FileExtension) & " File"
            End If
        End If
        Return strDisplayType
    End Function

    ''' <summary>
    ''' Passes the path through unchanged to FileIcon.GetFileIconPrivate, and forwards SmallIcon as
    ''' given.
    ''' </summary>
    <System.Security.SecurityCritical>
    Public Function GetIconByPath(ByVal ItemPath As String, ByVal SmallIcon As Boolean) As System.Drawing.Bitmap
        Return FileIcon.GetFileIconPrivate(ItemPath, SmallIcon)
    End Function

    ''' <summary>
    ''' Prefixes the extension with an asterisk before forwarding it, so ".txt" is passed on as
    ''' "*.txt" while "txt" would be passed as "*txt". SmallIcon is forwarded unchanged.
    ''' </summary>
    <System.Security.SecurityCritical>
    Public Function GetIconByExtension(ByVal FileExtension As String, ByVal SmallIcon As Boolean) As System.Drawing.Bitmap
        Return FileIcon.GetFileIconPrivate("*" & FileExtension, SmallIcon)
    End Function

    ''' <summary>
    ''' Turns a hexadecimal ETag into the Base64 form of the same bytes; for example "0aff" gives
    ''' bytes 0x0A and 0xFF and returns "Cv8=". The input must be bare hex: surrounding quotes or
    ''' any other non-hex character make Convert.ToByte throw FormatException. An empty string
    ''' returns an empty string.
    ''' </summary>
    Public Function ConvertETagToMD5(ByVal ETag As String) As String
        ' Len(ETag) / 2 is floating division, and the Double bound is rounded to an integer when
        ' the array is sized. A 32-character ETag gives an upper bound of 15, which is 16 bytes.
        ' With an odd length the bound is rounded and the loop then fails on the final
        ' one-character Substring.
        Dim MyArray(Len(ETag) / 2 - 1) As Byte
        For MyCounter As Integer = 0 To Len(ETag) - 1 Step 2
            ' The counter is always even, so MyCounter / 2 is an exact index, and each
            ' two-character pair is parsed as base 16.
            MyArray(MyCounter / 2) = Convert.ToByte(ETag.Substring(MyCounter, 2), 16)
        Next
        Return Convert.ToBase64String(MyArray)
    End Function


    ''' <summary>
    ''' Reverses ConvertETagToMD5: it decodes the Base64 and writes each byte as two lowercase hex
    ''' digits, so "Cv8=" returns "0aff". Uppercase hex in an ETag therefore comes back lowercase
    ''' after a round trip. Invalid Base64 throws FormatException, and no quotes are added around
    ''' the result.
    ''' </summary>
    Public Function ConvertMD5ToETag(ByVal MD5 As String) As String
        Dim MD5Bytes() As Byte = Convert.FromBase64String(MD5)
        Dim MyBuilder As New StringBuilder()
        For Each MyByte As Byte In MD5Bytes
            MyBuilder.Append(MyByte.ToString("x2"))
        Next
        Return MyBuilder.ToString()
    End Function

    ''' <summary>
    ''' The "r" pattern always uses the invariant culture and appends the literal "GMT" without
    ''' converting the value, so the caller must pass a UTC time. The epoch yields "Thu, 01 Jan 1970
    ''' 00:00:00 GMT".
    ''' </summary>
    Public Function FormatDateRFC1123(ByVal InputDate As DateTime) As String
        Return InputDate.ToString("r")
    End Function

    Public Function FormatDateISO8601(ByVal InputDate As DateTime) As String
        ' The "Z" is a literal and no conversion is done, so the caller must pass a UTC time. The
        ' invariant culture keeps the Gregorian year and the colons. The epoch formats as
        ' "1970-01-01T00:00:00.000Z".
        Return InputDate.ToString("yyyy-MM-dd\THH:mm:ss.fff\Z", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads ActiveTimeBias under the machine's time zone key, opened read-only. Windows keeps this
    ''' value in minutes, so that UTC equals local time plus the bias. There is no Try block, so a
    ''' missing key surfaces to the caller as NullReferenceException. A missing value comes back as
    ''' Nothing and converts to 0.
    ''' </summary>
    Public Function GetActiveTimeBias() As Int32
        Dim DateRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\TimeZoneInformation")
        Dim ActiveTimeBias As Int32 = DateRegKey.GetValue("ActiveTimeBias")
        DateRegKey.Close()
        Return ActiveTimeBias
    End Function

    ''' <summary>
    ''' Encodes the text as UTF-8 before Base64, so "é" becomes bytes C3 A9 and returns "w6k=".
    ''' Base64ToString reverses this exactly for any string. A Nothing input throws from GetBytes.
    ''' </summary>
    Public Function StringToBase64(ByVal PlainString As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(PlainString))
    End Function

    ''' <summary>
    ''' Invalid Base64 throws FormatException. Decoded bytes that are not valid UTF-8 become
    ''' replacement characters instead of raising an error.
    ''' </summary>
    Public Function Base64ToString(ByVal Base64String As String) As String
        Dim MyBytes As Byte() = Convert.FromBase64String(Base64String)
        Return Encoding.UTF8.GetString(MyBytes)
    End Function

    ''' <summary>
    ''' Rebuilds the whole extension-to-MIME table on every call, so a caller that looks up many
    ''' files pays the full cost each time unless it keeps the result. Each entry is an
    ''' "extension|type" string that is split apart below. Extensions include the leading dot and
    ''' may contain several dots, as in ".dll.config", which a lookup matches only when given that
    ''' full suffix.
    ''' </summary>
    Public Function GetContentTypesDictionary() As Dictionary(Of String, String)

        Dim MyContentTypes As New ArrayList
        MyContentTypes.Add(".323|text/h323")
        MyContentTypes.Add(".aaf|application/octet-stream")
        MyContentTypes.Add(".aca|application/octet-stream")
        MyContentTypes.Add(".accdb|application/msaccess")
        MyContentTypes.Add(".accde|application/msaccess")
        MyContentTypes.Add(".accdt|application/msaccess")
        MyContentTypes.Add(".acx|application/internet-property-stream")
        MyContentTypes.Add(".afm|application/octet-stream")
        MyContentTypes.Add(".ai|application/postscript")
        MyContentTypes.Add(".aif|audio/x-aiff")
        MyContentTypes.Add(".aifc|audio/aiff")
        MyContentTypes.Add(".aiff|audio/aiff")
        MyContentTypes.Add(".application|application/x-ms-application")
        MyContentTypes.Add(".art|image/x-jg")
        MyContentTypes.Add(".asd|application/octet-stream")
        MyContentTypes.Add(".asf|video/x-ms-asf")
        MyContentTypes.Add(".asi|application/octet-stream")
        MyContentTypes.Add(".asm|text/plain")
        MyContentTypes.Add(".asr|video/x-ms-asf")
        MyContentTypes.Add(".asx|video/x-ms-asf")
        MyContentTypes.Add(".atom|application/atom+xml")
        MyContentTypes.Add(".au|audio/basic")
        MyContentTypes.Add(".avi|video/x-msvideo")
        MyContentTypes.Add(".axs|application/olescript")
        MyContentTypes.Add(".bas|text/plain")
        MyContentTypes.Add(".bcpio|application/x-bcpio")
        MyContentTypes.Add(".bin|application/octet-stream")
        MyContentTypes.Add(".bmp|image/bmp")
        MyContentTypes.Add(".c|text/plain")
        MyContentTypes.Add(".cab|application/octet-stream")
        MyContentTypes.Add(".calx|application/vnd.ms-office.calx")
        MyContentTypes.Add(".cat|application/vnd.ms-pki.seccat")
        MyContentTypes.Add(".cdf|application/x-cdf")
        MyContentTypes.Add(".chm|application/octet-stream")
        MyContentTypes.Add(".class|application/x-java-applet")
        MyContentTypes.Add(".clp|application/x-msclip")
        MyContentTypes.Add(".cmx|image/x-cmx")
        MyContentTypes.Add(".cnf|text/plain")
        MyContentTypes.Add(".cod|image/cis-cod")
        MyContentTypes.Add(".cpio|application/x-cpio")
        MyContentTypes.Add(".cpp|text/plain")
        MyContentTypes.Add(".crd|application/x-mscardfile")
        MyContentTypes.Add(".crl|application/pkix-crl")
        MyContentTypes.Add(".crt|application/x-x509-ca-cert")
        MyContentTypes.Add(".csh|application/x-csh")
        MyContentTypes.Add(".css|text/css")
        MyContentTypes.Add(".csv|application/octet-stream")
        MyContentTypes.Add(".cur|application/octet-stream")
        MyContentTypes.Add(".dcr|application/x-director")
        MyContentTypes.Add(".deploy|application/octet-stream")
        MyContentTypes.Add(".der|application/x-x509-ca-cert")
        MyContentTypes.Add(".dib|image/bmp")
        MyContentTypes.Add(".dir|application/x-director")
        MyContentTypes.Add(".disco|text/xml")
        MyContentTypes.Add(".dll|application/x-msdownload")
        MyContentTypes.Add(".dll.config|text/xml")
        MyContentTypes.Add(".dlm|text/dlm")
        MyContentTypes.Add(".doc|application/msword")
        MyContentTypes.Add(".docm|application/vnd.ms-word.document.macroEnabled.12")
        MyContentTypes.Add(".docx|application/vnd.openxmlformats-officedocument.wordprocessingml.document")
        MyContentTypes.Add(".dot|application/msword")
        MyContentTypes.Add(".dotm|application/vnd.ms-word.template.macroEnabled.12")
        MyContentTypes.Add(".dotx|application/vnd.openxmlformats-officedocument.wordprocessingml.template")
        MyContentTypes.Add(".dsp|application/octet-stream")
        MyContentTypes.Add(".dtd|text/xml")
        MyContentTypes.Add(".dvi|application/x-dvi")
        MyContentTypes.Add(".dwf|drawing/x-dwf")
        MyContentTypes.Add(".dwp|application/octet-stream")
        MyContentTypes.Add(".dxr|application/x-director")
        MyContentTypes.Add(".eml|message/rfc822")
        MyContentTypes.Add(".emz|application/octet-stream")
        MyContentTypes.Add(".eot|application/octet-stream")
        MyContentTypes.Add(".eps|application/postscript")
        MyContentTypes.Add(".etx|text/x-setext")
        MyContentTypes.Add(".evy|application/envoy")
        MyContentTypes.Add(".exe|application/octet-stream")
        MyContentTypes.Add(".exe.config|text/xml")
        MyContentTypes.Add(".fdf|application/vnd.fdf")
        MyContentTypes.Add(".fif|application/fractals")
        MyContentTypes.Add(".fla|application/octet-stream")
        MyContentTypes.Add(".flr|x-world/x-vrml")
        MyContentTypes.Add(".flv|video/x-flv")
        MyContentTypes.Add(".gif|image/gif")
        MyContentTypes.Add(".gtar|application/x-gtar")
        MyContentTypes.Add(".gz|application/x-gzip")
        MyContentTypes.Add(".h|text/plain")
        MyContentTypes.Add(".hdf|application/x-hdf")
        MyContentTypes.Add(".hdml|text/x-hdml")
        MyContentTypes.Add(".hhc|application/x-oleobject")
        MyContentTypes.Add(".hhk|application/octet-stream")
        MyContentTypes.Add(".hhp|application/octet-stream")
        MyContentTypes.Add(".hlp|application/winhlp")
        MyContentTypes.Add(".hqx|application/mac-binhex40")
        MyContentTypes.Add(".hta|application/hta")
        MyContentTypes.Add(".htc|text/x-component")
        MyContentTypes.Add(".htm|text/html")
        MyContentTypes.Add(".html|text/html")
        MyContentTypes.Add(".htt|text/webviewhtml")
        MyContentTypes.Add(".hxt|text/html")
        MyContentTypes.Add(".ico|image/x-icon")
        MyContentTypes.Add(".ics|application/octet-stream")
        MyContentTypes.Add(".ief|image/ief")
        MyContentTypes.Add(".iii|application/x-iphone")
        MyContentTypes.Add(".inf|application/octet-stream")
        MyContentTypes.Add(".ins|application/x-internet-signup")
        MyContentTypes.Add(".isp|application/x-internet-signup")
        ' Although written in uppercase, this key is stored lowercased and matched
        ' case-insensitively, so ".ivf" and ".IVF" both find it.
        MyContentTypes.Add(".IVF|video/x-ivf")
        MyContentTypes.Add(".jar|application/java-archive")
        MyContentTypes.Add(".java|application/octet-stream")
        MyContentTypes.Add(".jck|application/liquidmotion")
        MyContentTypes.Add(".jcz|application/liquidmotion")
        MyContentTypes.Add(".jfif|image/pjpeg")
        MyContentTypes.Add(".jpb|application/octet-stream")
        MyContentTypes.Add(".jpe|image/jpeg")
        MyContentTypes.Add(".jpeg|image/jpeg")
        MyContentTypes.Add(".jpg|image/jpeg")
        MyContentTypes.Add(".js|application/x-javascript")
        MyContentTypes.Add(".jsx|text/jscript")
        MyContentTypes.Add(".latex|application/x-latex")
        MyContentTypes.Add(".lit|application/x-ms-reader")
        MyContentTypes.Add(".lpk|application/octet-stream")
        MyContentTypes.Add(".lsf|video/x-la-asf")
        MyContentTypes.Add(".lsx|video/x-la-asf")
        MyContentTypes.Add(".lzh|application/octet-stream")
        MyContentTypes.Add(".m13|application/x-msmediaview")
        MyContentTypes.Add(".m14|application/x-msmediaview")
        MyContentTypes.Add(".m1v|video/mpeg")
        MyContentTypes.Add(".m3u|audio/x-mpegurl")
        MyContentTypes.Add(".man|application/x-troff-man")
        MyContentTypes.Add(".manifest|application/x-ms-manifest")
        MyContentTypes.Add(".map|text/plain")
        MyContentTypes.Add(".mdb|application/x-msaccess")
        MyContentTypes.Add(".mdp|application/octet-stream")
        MyContentTypes.Add(".me|application/x-troff-me")
        MyContentTypes.Add(".mht|message/rfc822")
        MyContentTypes.Add(".mhtml|message/rfc822")
        MyContentTypes.Add(".mid|audio/mid")
        MyContentTypes.Add(".midi|audio/mid")
        MyContentTypes.Add(".mix|application/octet-stream")
        MyContentTypes.Add(".mmf|application/x-smaf")
        MyContentTypes.Add(".mno|text/xml")
        MyContentTypes.Add(".mny|application/x-msmoney")
        MyContentTypes.Add(".mov|video/quicktime")
        MyContentTypes.Add(".movie|video/x-sgi-movie")
        MyContentTypes.Add(".mp2|video/mpeg")
        MyContentTypes.Add(".mp3|audio/mpeg")
        MyContentTypes.Add(".mp4|video/mp4")
        MyContentTypes.Add(".mpa|video/mpeg")
        MyContentTypes.Add(".mpe|video/mpeg")
        MyContentTypes.Add(".mpeg|video/mpeg")
        MyContentTypes.Add(".mpg|video/mpeg")
        MyContentTypes.Add(".mpp|application/vnd.ms-project")
        MyContentTypes.Add(".mpv2|video/mpeg")
        MyContentTypes.Add(".ms|application/x-troff-ms")
        MyContentTypes.Add(".msi|application/octet-stream")
        MyContentTypes.Add(".mso|application/octet-stream")
        MyContentTypes.Add(".mvb|application/x-msmediaview")
        MyContentTypes.Add(".mvc|application/x-miva-compiled")
        MyContentTypes.Add(".nc|application/x-netcdf")
        MyContentTypes.Add(".nsc|video/x-ms-asf")
        MyContentTypes.Add(".nws|message/rfc822")
        MyContentTypes.Add(".ocx|application/octet-stream")
        MyContentTypes.Add(".oda|application/oda")
        MyContentTypes.Add(".odc|text/x-ms-odc")
        MyContentTypes.Add(".ods|application/oleobject")
        MyContentTypes.Add(".one|application/onenote")
        MyContentTypes.Add(".onea|application/onenote")
        MyContentTypes.Add(".onetoc|application/onenote")
        MyContentTypes.Add(".onetoc2|application/onenote")
        MyContentTypes.Add(".onetmp|application/onenote")
        MyContentTypes.Add(".onepkg|application/onenote")
        MyContentTypes.Add(".p10|application/pkcs10")
        MyContentTypes.Add(".p12|application/x-pkcs12")
        MyContentTypes.Add(".p7b|application/x-pkcs7-certificates")
        MyContentTypes.Add(".p7c|application/pkcs7-mime")
        MyContentTypes.Add(".p7m|application/pkcs7-mime")
        MyContentTypes.Add(".p7r|application/x-pkcs7-certreqresp")
        MyContentTypes.Add(".p7s|application/pkcs7-signature")
        MyContentTypes.Add(".pbm|image/x-portable-bitmap")
        MyContentTypes.Add(".pcx|application/octet-stream")
        MyContentTypes.Add(".pcz|application/octet-stream")
        MyContentTypes.Add(".pdf|application/pdf")
        MyContentTypes.Add(".pfb|application/octet-stream")
        MyContentTypes.Add(".pfm|application/octet-stream")
        MyContentTypes.Add(".pfx|application/x-pkcs12")
        MyContentTypes.Add(".pgm|image/x-portable-graymap")
        MyContentTypes.Add(".pko|application/vnd.ms-pki.pko")
        MyContentTypes.Add(".pma|application/x-perfmon")
        MyContentTypes.Add(".pmc|application/x-perfmon")
        MyContentTypes.Add(".pml|application/x-perfmon")
        MyContentTypes.Add(".pmr|application/x-perfmon")
        MyContentTypes.Add(".pmw|application/x-perfmon")
        MyContentTypes.Add(".png|image/png")
        MyContentTypes.Add(".pnm|image/x-portable-anymap")
        MyContentTypes.Add(".pnz|image/png")
        MyContentTypes.Add(".pot|application/vnd.ms-powerpoint")
        MyContentTypes.Add(".potm|application/vnd.ms-powerpoint.template.macroEnabled.12")
        MyContentTypes.Add(".potx|application/vnd.openxmlformats-officedocument.presentationml.template")
        MyContentTypes.Add(".ppam|application/vnd.ms-powerpoint.addin.macroEnabled.12")
        MyContentTypes.Add(".ppm|image/x-portable-pixmap")
        MyContentTypes.Add(".pps|application/vnd.ms-powerpoint")
        MyContentTypes.Add(".ppsm|application/vnd.ms-powerpoint.slideshow.macroEnabled.12")
        MyContentTypes.Add(".ppsx|application/vnd.openxmlformats-officedocument.presentationml.slideshow")
        MyContentTypes.Add(".ppt|application/vnd.ms-powerpoint")
        MyContentTypes.Add(".pptm|application/vnd.ms-powerpoint.presentation.macroEnabled.12")
        MyContentTypes.Add(".pptx|application/vnd.openxmlformats-officedocument.presentationml.presentation")
        MyContentTypes.Add(".prf|application/pics-rules")
        MyContentTypes.Add(".prm|application/octet-stream")
        MyContentTypes.Add(".prx|application/octet-stream")
        MyContentTypes.Add(".ps|application/postscript")
        MyContentTypes.Add(".psd|application/octet-stream")
        MyContentTypes.Add(".psm|application/octet-stream")
        MyContentTypes.Add(".psp|application/octet-stream")
        MyContentTypes.Add(".pub|application/x-mspublisher")
        MyContentTypes.Add(".qt|video/quicktime")
        MyContentTypes.Add(".qtl|application/x-quicktimeplayer")
        MyContentTypes.Add(".qxd|application/octet-stream")
        MyContentTypes.Add(".ra|audio/x-pn-realaudio")
        MyContentTypes.Add(".ram|audio/x-pn-realaudio")
        MyContentTypes.Add(".rar|application/octet-stream")
        MyContentTypes.Add(".ras|image/x-cmu-raster")
        MyContentTypes.Add(".rf|image/vnd.rn-realflash")
        MyContentTypes.Add(".rgb|image/x-rgb")
        MyContentTypes.Add(".rm|application/vnd.rn-realmedia")
        MyContentTypes.Add(".rmi|audio/mid")
        MyContentTypes.Add(".roff|application/x-troff")
        MyContentTypes.Add(".rpm|audio/x-pn-realaudio-plugin")
        MyContentTypes.Add(".rtf|application/rtf")
        MyContentTypes.Add(".rtx|text/richtext")
        MyContentTypes.Add(".scd|application/x-msschedule")
        MyContentTypes.Add(".sct|text/scriptlet")
        MyContentTypes.Add(".sea|application/octet-stream")
        MyContentTypes.Add(".setpay|application/set-payment-initiation")
        MyContentTypes.Add(".setreg|application/set-registration-initiation")
        MyContentTypes.Add(".sgml|text/sgml")
        MyContentTypes.Add(".sh|application/x-sh")
        MyContentTypes.Add(".shar|application/x-shar")
        MyContentTypes.Add(".sit|application/x-stuffit")
        MyContentTypes.Add(".sldm|application/vnd.ms-powerpoint.slide.macroEnabled.12")
        MyContentTypes.Add(".sldx|application/vnd.openxmlformats-officedocument.presentationml.slide")
        MyContentTypes.Add(".smd|audio/x-smd")
        MyContentTypes.Add(".smi|application/octet-stream")
        MyContentTypes.Add(".smx|audio/x-smd")
        MyContentTypes.Add(".smz|audio/x-smd")
        MyContentTypes.Add(".snd|audio/basic")
        MyContentTypes.Add(".snp|application/octet-stream")
        MyContentTypes.Add(".spc|application/x-pkcs7-certificates")
        MyContentTypes.Add(".spl|application/futuresplash")
        MyContentTypes.Add(".src|application/x-wais-source")
        MyContentTypes.Add(".ssm|application/streamingmedia")
        MyContentTypes.Add(".sst|application/vnd.ms-pki.certstore")
        MyContentTypes.Add(".stl|application/vnd.ms-pki.stl")
        MyContentTypes.Add(".sv4cpio|application/x-sv4cpio")
        MyContentTypes.Add(".sv4crc|application/x-sv4crc")
        MyContentTypes.Add(".swf|application/x-shockwave-flash")
        MyContentTypes.Add(".t|application/x-troff")
        MyContentTypes.Add(".tar|application/x-tar")
        MyContentTypes.Add(".tcl|application/x-tcl")
        MyContentTypes.Add(".tex|application/x-tex")
        MyContentTypes.Add(".texi|application/x-texinfo")
        MyContentTypes.Add(".texinfo|application/x-texinfo")
        MyContentTypes.Add(".tgz|application/x-compressed")
        MyContentTypes.Add(".thmx|application/vnd.ms-officetheme")
        MyContentTypes.Add(".thn|application/octet-stream")
        MyContentTypes.Add(".tif|image/tiff")
        MyContentTypes.Add(".tiff|image/tiff")
        MyContentTypes.Add(".toc|application/octet-stream")
        MyContentTypes.Add(".tr|application/x-troff")
        MyContentTypes.Add(".trm|application/x-msterminal")
        MyContentTypes.Add(".tsv|text/tab-separated-values")
        MyContentTypes.Add(".ttf|application/octet-stream")
        MyContentTypes.Add(".txt|text/plain")
        MyContentTypes.Add(".u32|application/octet-stream")
        MyContentTypes.Add(".uls|text/iuls")
        MyContentTypes.Add(".ustar|application/x-ustar")
        MyContentTypes.Add(".vbs|text/vbscript")
        MyContentTypes.Add(".vcf|text/x-vcard")
        MyContentTypes.Add(".vcs|text/plain")
        MyContentTypes.Add(".vdx|application/vnd.ms-visio.viewer")
        MyContentTypes.Add(".vml|text/xml")
        MyContentTypes.Add(".vsd|application/vnd.visio")
        MyContentTypes.Add(".vss|application/vnd.visio")
        MyContentTypes.Add(".vst|application/vnd.visio")
        MyContentTypes.Add(".vsto|application/octet-stream")
        MyContentTypes.Add(".vsw|application/vnd.visio")
        MyContentTypes.Add(".vsx|application/vnd.visio")
        MyContentTypes.Add(".vtx|application/vnd.visio")
        MyContentTypes.Add(".wav|audio/wav")
        MyContentTypes.Add(".wax|audio/x-ms-wax")
        MyContentTypes.Add(".wbmp|image/vnd.wap.wbmp")
        MyContentTypes.Add(".wcm|application/vnd.ms-works")
        MyContentTypes.Add(".wdb|application/vnd.ms-works")
        MyContentTypes.Add(".wks|application/vnd.ms-works")
        MyContentTypes.Add(".wm|video/x-ms-wm")
        MyContentTypes.Add(".wma|audio/x-ms-wma")
        MyContentTypes.Add(".wmd|application/x-ms-wmd")
        MyContentTypes.Add(".wmf|application/x-msmetafile")
        MyContentTypes.Add(".wml|text/vnd.wap.wml")
        MyContentTypes.Add(".wmlc|application/vnd.wap.wmlc")
        MyContentTypes.Add(".wmls|text/vnd.wap.wmlscript")
        MyContentTypes.Add(".wmlsc|application/vnd.wap.wmlscriptc")
        MyContentTypes.Add(".wmp|video/x-ms-wmp")
        MyContentTypes.Add(".wmv|video/x-ms-wmv")
        MyContentTypes.Add(".wmx|video/x-ms-wmx")
        MyContentTypes.Add(".wmz|application/x-ms-wmz")
        MyContentTypes.Add(".wps|application/vnd.ms-works")
        MyContentTypes.Add(".wri|application/x-mswrite")
        MyContentTypes.Add(".wrl|x-world/x-vrml")
        MyContentTypes.Add(".wrz|x-world/x-vrml")
        MyContentTypes.Add(".wsdl|text/xml")
        MyContentTypes.Add(".wvx|video/x-ms-wvx")
        MyContentTypes.Add(".x|application/directx")
        MyContentTypes.Add(".xaf|x-world/x-vrml")
        MyContentTypes.Add(".xap|application/x-silverlight-app")
        MyContentTypes.Add(".xaml|application/xaml+xml")
        MyContentTypes.Add(".xbap|application/x-ms-xbap")
        MyContentTypes.Add(".xbm|image/x-xbitmap")
        MyContentTypes.Add(".xdr|text/plain")
        MyContentTypes.Add(".xla|application/vnd.ms-excel")
        MyContentTypes.Add(".xlam|application/vnd.ms-excel.addin.macroEnabled.12")
        MyContentTypes.Add(".xlc|application/vnd.ms-excel")
        MyContentTypes.Add(".xlm|application/vnd.ms-excel")
        MyContentTypes.Add(".xls|application/vnd.ms-excel")
        MyContentTypes.Add(".xlsb|application/vnd.ms-excel.sheet.binary.macroEnabled.12")
        MyContentTypes.Add(".xlsm|application/vnd.ms-excel.sheet.macroEnabled.12")
        MyContentTypes.Add(".xlsx|application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
        MyContentTypes.Add(".xlt|application/vnd.ms-excel")
        MyContentTypes.Add(".xltm|application/vnd.ms-excel.template.macroEnabled.12")
        MyContentTypes.Add(".xltx|application/vnd.openxmlformats-officedocument.spreadsheetml.template")
        MyContentTypes.Add(".xlw|application/vnd.ms-excel")
        MyContentTypes.Add(".xml|text/xml")
        MyContentTypes.Add(".xof|x-world/x-vrml")
        MyContentTypes.Add(".xpm|image/x-xpixmap")
        MyContentTypes.Add(".xps|application/vnd.ms-xpsdocument")
        MyContentTypes.Add(".xsd|text/xml")
        MyContentTypes.Add(".xsf|text/xml")
        MyContentTypes.Add(".xsl|text/xml")
        MyContentTypes.Add(".xslt|text/xml")
        MyContentTypes.Add(".xsn|application/octet-stream")
        MyContentTypes.Add(".xtp|application/octet-stream")
        MyContentTypes.Add(".xwd|image/x-xwindowdump")
        MyContentTypes.Add(".z|application/x-compress")
        MyContentTypes.Add(".zip|application/x-zip-compressed")
        ' Sorting uses the ArrayList default comparer and only decides the order in which entries
        ' are added. Lookups by key do not depend on that order.
        MyContentTypes.Sort()


        ' With the case-insensitive comparer, keys that differ only in case count as duplicates.
        ' Each extension may therefore appear only once in the list, ignoring case, or Add throws
        ' ArgumentException.
        Dim MyDictionary As New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        Dim MyArray() As String
        For Each ContentType As Object In MyContentTypes
            MyArray = Split(ContentType, "|")
            ' LCase does not change which lookups match, since the comparer ignores case, but it
            ' makes the stored key text lowercase, which is what enumerating Keys returns. Only
            ' the first two parts of the split are used.
            MyDictionary.Add(LCase(MyArray(0)), MyArray(1))
        Next
        Return MyDictionary

    End Function

    ''' <summary>
    ''' Builds a pre-signed GET URL in the query-string style. The expiry, any x-amz- parameters and
    ''' the resource are signed with an HMAC-SHA1 keyed by the secret key. The access key id, the
    ''' expiry and the signature are then appended to the URL. The secret key only keys the HMAC and
    ''' never appears in the returned text.
    ''' </summary>
    Public Function BuildExpiresURL( _
        ByVal UseSSL As Boolean, _
        ByVal RequestEndpoint As String, _
        ByVal BucketName As String, _
        ByVal KeyName As String, _
        ByVal QueryString As String, _
        ByVal Expires As Date, _
        ByVal AWSAccessKeyId As String, _
        ByVal AWSSecretAccessKey As String) As String

        ' EpochDate has an unspecified kind, and DateTime subtraction ignores kinds, so the
        ' difference counts from midnight 1970-01-01 UTC. ToUniversalTime treats Local and
        ' Unspecified values of Expires as local time, and a UTC Expires of 1970-01-01 01:00:00
        ' gives 3600. TotalSeconds is a Double and is rounded when stored into the Long.
        Dim EpochDate As New Date(1970, 1, 1)
        Dim Seconds As Long = (Expires.ToUniversalTime - EpochDate).TotalSeconds

        ' The signed text starts with the verb, then two empty lines for the content MD5 and
        ' content type, then the expiry seconds in place of a date. Each part ends with a line
        ' feed, giving for example "GET\n\n\n3600\n".
        Dim StringToSign As String = ""
        StringToSign = StringToSign & "GET" & vbLf
        StringToSign = StringToSign & vbLf
        StringToSign = StringToSign & vbLf
        StringToSign = StringToSign & Seconds & vbLf

        Dim CanonicalQueryStringNoAPI As String = ""
        Dim UserGeneratedQueryString As String = ""
        ' Each name=value pair takes one of two paths. Names starting with x-amz- in any case are
        ' added to the signed text as lowercase "name:value" lines, and all other pairs join
        ' UserGeneratedQueryString for the signed resource. Either way the pair is also appended
        ' as given to the URL, so "?versionId=3&x-amz-foo=Bar" signs "x-amz-foo:Bar" and a
        ' resource ending "?versionId=3".
        If QueryString <> "" Then
            Dim QueryStringToEvaluate As String = QueryString
            ' Only one leading "?" is optional and removed, so "?a=1" and "a=1" are handled the
            ' same way.
            If InStr(QueryStringToEvaluate, "?") = 1 Then
                QueryStringToEvaluate = Right(QueryStringToEvaluate, Len(QueryStringToEvaluate) - 1)
            End If
            Dim QueryStringArray() As String = Split(QueryStringToEvaluate, "&")
            For Counter As Integer = LBound(QueryStringArray) To UBound(QueryStringArray)
                ' Pieces without "=" are skipped, so such a parameter is neither signed nor added
                ' to the URL. The x-amz- lines are signed in the order in which they appear in
                ' QueryString.
                If InStr(QueryStringArray(Counter), "=") > 0 Then
                    Dim MyArray() As String
                    MyArray = Split(QueryStringArray(Counter), "=")
                    If InStr(LCase(MyArray(0)), "x-amz-") = 1 Then
                        StringToSign = StringToSign & LCase(MyArray(0)) & ":" & MyArray(1) & vbLf
                    Else
                        ' A leading "&" is added to each piece here, and it is stripped once when
                        ' the resource is built.
                        UserGeneratedQueryString = UserGeneratedQueryString & "&" & QueryStringArray(Counter)
                    End If
                    CanonicalQueryStringNoAPI = CanonicalQueryStringNoAPI & "&" & QueryStringArray(Counter)
                End If
            Next
        End If

        ' The signed resource is always path style, "/" bucket "/" key, even when the URL below
        ' puts the bucket in the host. EscapeDataString also turns "/" into "%2F", so the key "a
        ' b/c.jpg" becomes "a%20b%2Fc.jpg". The URL uses the same escaping, so the signed and sent
        ' key text are identical.
        StringToSign = StringToSign & "/" & BucketName & "/" & Uri.EscapeDataString(KeyName)
        If UserGeneratedQueryString <> "" Then
            ' Right with Len - 1 drops the leading "&" that came with the first collected pair.
            StringToSign = StringToSign & "?" & Right(UserGeneratedQueryString, Len(UserGeneratedQueryString) - 1)
        End If

        ' The secret is UTF-8 encoded as the HMAC key, and the signed text is UTF-8 encoded as the
        ' message. The 20-byte SHA-1 digest becomes 28 Base64 characters, which may contain "+",
        ' "/" and "=". For that reason the signature is escaped when it enters the URL.
        Dim hmac As New System.Security.Cryptography.HMACSHA1(System.Text.Encoding.UTF8.GetBytes(AWSSecretAccessKey))
        Dim SignatureString = Convert.ToBase64String(hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(StringToSign)))

        Dim FullURLPath As String = ""
        If UseSSL Then
            FullURLPath = FullURLPath & "https://"
        Else
            FullURLPath = FullURLPath & "http://"
        End If
        ' An empty endpoint defaults to the global host. This check comes before the suffix test,
        ' so the default still gets the bucket placement below.
        If RequestEndpoint = "" Then
            RequestEndpoint = "s3.amazonaws.com"
        End If
        ' Only hosts ending in .amazonaws.com, compared in lowercase, get bucket placement:
        ' SharedModule.GetIsVirtualHostedBucket chooses between "bucket.host/" and "host/bucket/".
        ' Any other endpoint gets just "host/", so there the bucket name is carried only in the
        ' signed resource and not in the URL.
        If LCase(RequestEndpoint).EndsWith(".amazonaws.com") Then
            Dim IsVirtualHostedBucket As Boolean = SharedModule.GetIsVirtualHostedBucket(BucketName)
            If IsVirtualHostedBucket Then
                FullURLPath = FullURLPath & BucketName & "."
            End If
            FullURLPath = FullURLPath & RequestEndpoint & "/"
            If IsVirtualHostedBucket = False Then
                FullURLPath = FullURLPath & BucketName & "/"
            End If
        Else
            FullURLPath = FullURLPath & RequestEndpoint & "/"
        End If
        FullURLPath = FullURLPath & Uri.EscapeDataString(KeyName) & "?AWSAccessKeyId=" & AWSAccessKeyId & "&Expires=" & Seconds & "&Signature=" & Uri.EscapeDataString(SignatureString)
        If CanonicalQueryStringNoAPI <> "" Then
            FullURLPath = FullURLPath & CanonicalQueryStringNoAPI
        End If

        Return FullURLPath

    End Function

End Class

End Namespace
