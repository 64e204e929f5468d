' Exposes regular-expression search, group lookup and replacement to COM callers through two
' engines: the native bregonig library reached by P/Invoke (the OngRE methods) and .NET Regex (the
' NetRE methods). Both are driven by the Pattern and IgnoreCase properties set before each call.
' Match lists come back as "index TAB length" lines joined by CRLF, and per-match replacement
' results are joined by ChrW(1), so the two engines give output of the same shape. The native
' methods copy the target into unmanaged memory, call BoMatch or BoSubst over a pointer range,
' read positions from the returned BREGEXP block, then free the block and the copy. The class also
' installs or updates the Excelre add-in and opens workbooks on background tasks through
' late-bound Excel automation. It manages one shared task pane whose title and settings come from
' ReadIni, which parses Excelre.ini into shared fields.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Text
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Registered for late-bound COM use under the ProgId "NetRE"; AutoDispatch gives callers an
''' IDispatch interface, so every public member here is reachable by name.
''' </summary>
<ComVisible(True)> <ClassInterface(ClassInterfaceType.AutoDispatch)> <ProgId("NetRE")> Public Class InterfaceFunctions

    ''' <summary>
    ''' Regex text used by every OngRE and NetRE method; it is read afresh on each call, so the
    ''' caller sets it before calling a search or replace method.
    ''' </summary>
    Public Property Pattern As String = ""
    ''' <summary>
    ''' When True the native methods add the "i" option and the .NET methods use
    ''' RegexOptions.IgnoreCase.
    ''' </summary>
    Public Property IgnoreCase As Boolean = False

    ''' <summary>
    ''' Control hosted in the task pane; CreateCTP assigns a new UserControl1 here each time it
    ''' makes a pane.
    ''' </summary>
    Public uc As System.Windows.Forms.UserControl
    ''' <summary>
    ''' Shared across instances, so only one pane is tracked at a time; CreateCTP deletes the
    ''' previous one before storing a new one.
    ''' </summary>
    Public Shared ctp As CustomTaskPane
    ''' <summary>
    ''' These settings are filled by ReadIni from Excelre.ini and shared by every instance; once
    ''' read, each switch is True only when its key line ends in "1".
    ''' </summary>
    Friend Shared swEnglish As Boolean
    Friend Shared swNRE As Boolean
    Friend Shared swORE As Boolean
    Friend Shared swUpLow As Boolean
    Friend Shared swAsk As Boolean
    Friend Shared swBook As Boolean
    Friend Shared strGrepFl As String
    Friend Shared swGrepSub As Boolean
    ''' <summary>
    ''' Eleven slots each (indexes 0 to 10), filled from the FTEXT, RTEXT and DTEXT lines of the ini
    ''' file.
    ''' </summary>
    Friend Shared arFtxt(10) As String
    Friend Shared arRtxt(10) As String
    Friend Shared arDtxt(10) As String

#Region "Declare Function"

    ''' <summary>
    ''' Searches the range from targetstartp to targetendp inside the buffer that starts at
    ''' strstartp. A result above zero means a match, and rxp then receives a BREGEXP block that the
    ''' caller frees with BRegfree; msg is a buffer with capacity 80 for message text.
    ''' </summary>
    <DllImport("bregonig.dll", EntryPoint:="BoMatch", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function BoMatch(ByVal patternp As String, ByVal optionp As String, ByVal strstartp As IntPtr, ByVal targetstartp As IntPtr, ByVal targetendp As IntPtr, ByVal one_shot As Boolean, ByRef rxp As IntPtr, ByVal msg As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Substitutes substp for matches in the pointer range; the output text is read from the outp
    ''' field of the block returned in rxp.
    ''' </summary>
    <DllImport("bregonig.dll", EntryPoint:="BoSubst", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function BoSubst(ByVal patternp As String, ByVal substp As String, ByVal optionp As String, ByVal strstartp As IntPtr, ByVal targetstartp As IntPtr, ByVal targetendp As IntPtr, <MarshalAs(UnmanagedType.FunctionPtr)> ByVal callback As BoSubstCallbackDelegate, ByRef rxp As IntPtr, ByVal msg As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Returns a pointer to a Unicode version string held by the library, which OngREVer converts
    ''' to a managed string.
    ''' </summary>
    <DllImport("bregonig.dll", EntryPoint:="BRegexpVersion", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function BRegexpVersion(ByVal version As String) As IntPtr
    End Function

    ''' <summary>
    ''' Frees a block returned through rxp; every caller does this in a Finally, so the block is
    ''' released even if reading it throws.
    ''' </summary>
    <DllImport("bregonig.dll", EntryPoint:="BRegfree", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub BRegfree(ByVal rx As IntPtr)
    End Sub

    ''' <summary>
    ''' Callback type for BoSubst; every call in this class passes Nothing for it.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Protected Delegate Function BoSubstCallbackDelegate(ByVal kind As Integer, ByVal value As Integer, ByVal index As IntPtr) As Boolean
#End Region

    ''' <summary>
    ''' Managed mirror of the native result block, read field by field in declaration order, so
    ''' order and types must match the library layout. startpp and endpp point to pointer arrays
    ''' whose slot 0 bounds the whole match and whose slots 1 to nparens bound the groups.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure BREGEXP
        Public outp As IntPtr
        Public outendp As IntPtr
        Public splitctr As Integer
        Public splitpp As IntPtr
        Public rsv1 As Integer
        Public parap As IntPtr
        Public paraendp As IntPtr
        Public transtblp As IntPtr
        Public startpp As IntPtr
        Public endpp As IntPtr
        Public nparens As Integer
    End Structure

    ''' <summary>
    ''' Returns the library version text, or an empty string if the call throws, for example when
    ''' bregonig.dll cannot be loaded.
    ''' </summary>
    Public Function OngREVer() As String
        Dim ptrVer As IntPtr
        Dim strVer As String = ""

        OngREVer = ""

        Try
            ptrVer = BRegexpVersion(strVer)
            OngREVer = Marshal.PtrToStringUni(ptrVer)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' True when Pattern matches anywhere in strTarget. If BoMatch throws, lRet keeps its default 0
    ''' and the result is False.
    ''' </summary>
    Public Function OngRETest(ByVal strTarget As String) As Boolean
        Dim Options As String
        Dim cp As IntPtr
        Dim strsp As Integer
        Dim strlen As Integer
        Dim sp As IntPtr
        Dim ep As IntPtr
        Dim rp As IntPtr
        Dim lRet As Integer
        Dim sb As New StringBuilder(80)

        Options = ""
        If IgnoreCase Then Options = "i"

        'テキストをコピーする
        cp = Marshal.StringToHGlobalUni(strTarget)

        '検索開始・終了位置の指定
        strsp = 0
        ' The text is copied to unmanaged UTF-16 memory because BoMatch works on raw pointers. sp
        ' and ep are byte addresses found as character index times Len(New Char), the 2-byte width
        ' of a character, so a 5-character text gives ep = cp + 10.
        strlen = strTarget.Length
        sp = cp + strsp * Len(New Char)
        ep = cp + strlen * Len(New Char)
        rp = IntPtr.Zero

        Try
            lRet = BoMatch(Pattern, Options, cp, sp, ep, False, rp, sb)

        Catch ex As Exception

        Finally
            ' The native block is freed here. cp is released after the Try, so it is freed even
            ' when BoMatch throws.
            If rp <> IntPtr.Zero Then BRegfree(rp)
        End Try
        Marshal.FreeHGlobal(cp)

        If lRet <= 0 Then OngRETest = False : Exit Function

        OngRETest = True
    End Function

    ''' <summary>
    ''' Lists every match as zero-based "index TAB length" lines joined by CRLF by calling BoMatch
    ''' repeatedly and moving the start pointer past each match. Example: pattern "a+" on "baaca"
    ''' finds characters 1 to 3, then 4 to 5, and returns "1", TAB, "2", CRLF, "4", TAB, "1".
    ''' Returns an empty string when nothing matches.
    ''' </summary>
    Public Function OngREExe(ByVal strTarget As String) As String
        Dim Options As String
        Dim cp As IntPtr
        Dim strsp As Integer
        Dim strlen As Integer
        Dim sp As IntPtr
        Dim ep As IntPtr
        Dim lRet As Integer
        Dim sb As New StringBuilder(80)

        Options = ""
        If IgnoreCase Then Options = "i"

        'テキストをコピーする
        cp = Marshal.StringToHGlobalUni(strTarget)

        '検索開始・終了位置の指定
        strsp = 0
        strlen = strTarget.Length
        Dim blnEnd As Boolean = False
        Dim ctr As Integer
        Dim startp As IntPtr
        Dim endp As IntPtr
        Dim idx1, idx2, idx3 As Integer
        Dim strMatch As String = ""
        Dim rp As IntPtr

        ' Each pass rebuilds sp from strsp and resets rp, so the Finally frees only a block
        ' produced by this pass.
        Do Until blnEnd
            sp = cp + strsp * Len(New Char)
            ep = cp + strlen * Len(New Char)
            rp = IntPtr.Zero

            Try
                lRet = BoMatch(Pattern, Options, cp, sp, ep, False, rp, sb)

                If lRet > 0 Then
                    ' Copy the native block into managed fields; slot 0 of the startpp and endpp
                    ' arrays holds the bounds of the whole match.
                    Dim br As BREGEXP = DirectCast(Marshal.PtrToStructure(rp, GetType(BREGEXP)), BREGEXP)

                    ctr = 0
                    startp = Marshal.ReadIntPtr(br.startpp, ctr * IntPtr.Size)
                    endp = Marshal.ReadIntPtr(br.endpp, ctr * IntPtr.Size)
                    If startp <> IntPtr.Zero Then
                        ' A pointer difference in bytes divided by the character width gives a
                        ' zero-based character index: a match from cp + 2 to cp + 6 gives idx1 1,
                        ' idx2 3 and length idx3 2.
                        idx1 = CInt((startp.ToInt64 - cp.ToInt64) / Len(New Char))
                        idx2 = CInt((endp.ToInt64 - cp.ToInt64) / Len(New Char))
                        idx3 = idx2 - idx1
                        If strMatch <> "" Then strMatch = strMatch & vbCrLf
                        strMatch = strMatch & idx1 & vbTab & idx3
                        ' A zero-length match moves the search start one past the match, so the
                        ' loop cannot keep finding the same empty match. A match as long as the
                        ' whole text ends the loop.
                        If strlen - idx3 > 0 Then
                            If idx3 = 0 Then
                                strsp = idx1 + 1
                            Else
                                strsp = idx2
                            End If
                        Else
                            blnEnd = True
                        End If

                    End If

                Else

                    blnEnd = True
                End If

            Catch ex As Exception
                ' Any exception ends the loop; matches found before it are still returned.
                blnEnd = True
            Finally
                If rp <> IntPtr.Zero Then BRegfree(rp)
            End Try
        Loop
        Marshal.FreeHGlobal(cp)

        OngREExe = strMatch
    End Function

    ''' <summary>
    ''' True when the IDX1-th match, counting from 1, exists and IDX2 is no more than the group
    ''' count reported for it. Every match is counted, so the whole text is scanned even after match
    ''' IDX1. If no match number equals IDX1, lngIDX2 stays 0 and only an IDX2 of 0 or less passes.
    ''' </summary>
    Public Function OngRETest2(ByVal strTarget As String, ByVal IDX1 As Long, ByVal IDX2 As Long) As Boolean
        Dim Options As String
        Dim cp As IntPtr
        Dim strsp As Integer
        Dim strlen As Integer
        Dim sp As IntPtr
        Dim ep As IntPtr
        Dim lRet As Integer
        Dim sb As New StringBuilder(80)
        Dim br As BREGEXP = New BREGEXP

        Options = ""
        If IgnoreCase Then Options = "i"

        '検索開始・終了位置の指定
        strsp = 0
        strlen = strTarget.Length
        Dim blnEnd As Boolean = False
        Dim ctr As Integer
        Dim startp As IntPtr
        Dim endp As IntPtr
        Dim midx1, midx2, idx3 As Integer
        Dim lngIDX1 As Long = 0
        Dim lngIDX2 As Long = 0
        Dim rp As IntPtr

        'テキストをコピーする
        cp = Marshal.StringToHGlobalUni(strTarget)

        Do Until blnEnd
            sp = cp + strsp * Len(New Char)
            ep = cp + strlen * Len(New Char)
            rp = IntPtr.Zero

            Try
                lRet = BoMatch(Pattern, Options, cp, sp, ep, False, rp, sb)

                If lRet > 0 Then
                    br = DirectCast(Marshal.PtrToStructure(rp, GetType(BREGEXP)), BREGEXP)

                    ctr = 0
                    startp = Marshal.ReadIntPtr(br.startpp, ctr * IntPtr.Size)
                    endp = Marshal.ReadIntPtr(br.endpp, ctr * IntPtr.Size)
                    If startp <> IntPtr.Zero Then
                        midx1 = CInt((startp.ToInt64 - cp.ToInt64) / Len(New Char))
                        midx2 = CInt((endp.ToInt64 - cp.ToInt64) / Len(New Char))
                        idx3 = midx2 - midx1
                        lngIDX1 = lngIDX1 + 1
                        ' The nparens of the IDX1-th match becomes the highest group number IDX2
                        ' may ask for; for a pattern with two capture groups it is 2.
                        If lngIDX1 = IDX1 Then lngIDX2 = br.nparens
                        If strlen - idx3 > 0 Then
                            If idx3 = 0 Then
                                strsp = midx1 + 1
                            Else
                                strsp = midx2
                            End If
                        Else
                            blnEnd = True
                        End If

                    End If

                Else

                    blnEnd = True
                End If

            Catch ex As Exception
                blnEnd = True
            Finally
                If rp <> IntPtr.Zero Then BRegfree(rp)
            End Try
        Loop
        Marshal.FreeHGlobal(cp)

        OngRETest2 = False

        ' IDX1 <= lngIDX1 checks that the total match count reaches IDX1.
        If IDX1 <= lngIDX1 AndAlso IDX2 <= lngIDX2 Then OngRETest2 = True
    End Function

    ''' <summary>
    ''' Returns the text of group IDX2 of the IDX1-th match (IDX1 from 1, group 0 being the whole
    ''' match). Returns an empty string when there are fewer matches, when IDX2 is outside 0 to
    ''' nparens, or when the group has no recorded position.
    ''' </summary>
    Public Function OngREExe2(ByVal strTarget As String, ByVal IDX1 As Long, ByVal IDX2 As Long) As String
        Dim Options As String
        Dim cp As IntPtr
        Dim strsp As Integer
        Dim strlen As Integer
        Dim sp As IntPtr
        Dim ep As IntPtr
        Dim lRet As Integer
        Dim sb As New StringBuilder(80)
        Dim br As BREGEXP = New BREGEXP

        Options = ""
        If IgnoreCase Then Options = "i"

        '検索開始・終了位置の指定
        strsp = 0
        strlen = strTarget.Length
        Dim blnEnd As Boolean = False
        Dim ctr As Integer
        Dim startp As IntPtr
        Dim endp As IntPtr
        Dim midx1, midx2, idx3 As Integer
        Dim lngIDX1 As Long = 0
        Dim ix1, ix2 As Integer
        Dim strMatch As String = ""
        Dim rp As IntPtr

        'テキストをコピーする
        cp = Marshal.StringToHGlobalUni(strTarget)

        Do Until blnEnd
            sp = cp + strsp * Len(New Char)
            ep = cp + strlen * Len(New Char)
            rp = IntPtr.Zero

            Try
                lRet = BoMatch(Pattern, Options, cp, sp, ep, False, rp, sb)

                If lRet > 0 Then
                    br = DirectCast(Marshal.PtrToStructure(rp, GetType(BREGEXP)), BREGEXP)

                    ctr = 0
                    startp = Marshal.ReadIntPtr(br.startpp, ctr * IntPtr.Size)
                    endp = Marshal.ReadIntPtr(br.endpp, ctr * IntPtr.Size)
                    If startp <> IntPtr.Zero Then
                        midx1 = CInt((startp.ToInt64 - cp.ToInt64) / Len(New Char))
                        midx2 = CInt((endp.ToInt64 - cp.ToInt64) / Len(New Char))
                        idx3 = midx2 - midx1
                        lngIDX1 = lngIDX1 + 1
                        ' Once the requested match is reached the loop exits even if the group
                        ' lookup finds nothing, so later matches are never searched.
                        If lngIDX1 = IDX1 Then
                            If IDX2 >= 0 AndAlso IDX2 <= br.nparens Then
                                ctr = CInt(IDX2)
                                startp = Marshal.ReadIntPtr(br.startpp, ctr * IntPtr.Size)
                                endp = Marshal.ReadIntPtr(br.endpp, ctr * IntPtr.Size)
                                If startp <> IntPtr.Zero Then
                                    ix1 = CInt((startp.ToInt64 - cp.ToInt64) / Len(New Char))
                                    ix2 = CInt((endp.ToInt64 - cp.ToInt64) / Len(New Char))
                                    ix2 = ix2 - ix1
                                    ' Mid is 1-based, hence ix1 + 1, and ix2 now holds the group
                                    ' length. A group from cp + 4 to cp + 8 gives ix1 2, length 2
                                    ' and Mid(strTarget, 3, 2).
                                    strMatch = Mid(strTarget, ix1 + 1, ix2)
                                End If
                            End If
                            ' Leaving the loop from inside the Try still runs the Finally, so this
                            ' match's block is freed before cp.
                            Exit Do
                        End If
                        If strlen - idx3 > 0 Then
                            If idx3 = 0 Then
                                strsp = midx1 + 1
                            Else
                                strsp = midx2
                            End If
                        Else
                            blnEnd = True
                        End If

                    End If

                Else

                    blnEnd = True
                End If

            Catch ex As Exception
                blnEnd = True
            Finally
                If rp <> IntPtr.Zero Then BRegfree(rp)
            End Try
        Loop
        Marshal.FreeHGlobal(cp)

        OngREExe2 = strMatch
    End Function

    ''' <summary>
    ''' Replaces every match in one BoSubst call with the "g" option and returns the whole rewritten
    ''' text. Returns strTarget unchanged when nothing matches or the call throws.
    ''' </summary>
    Public Function OngREReplace(ByVal strTarget As String, ByVal strReplace As String) As String
        Dim Options As String
        Dim cp As IntPtr
        Dim strsp As Integer
        Dim strlen As Integer
        Dim sp As IntPtr
        Dim ep As IntPtr
        Dim lRet As Integer
        Dim sb As New StringBuilder(80)
        Dim br As BREGEXP = New BREGEXP

        Options = "g"
        If IgnoreCase Then Options = Options & "i"

        Dim strSub As String = strReplace
        ' The native call gets ChrW(2) in place of an empty replacement, and every ChrW(2) is
        ' removed from the result at the end, so an empty strReplace deletes the matches.
        If strSub = "" Then strSub = ChrW(2)

        'テキストをコピーする
        cp = Marshal.StringToHGlobalUni(strTarget)

        '検索開始・終了位置の指定
        strsp = 0
        strlen = strTarget.Length
        sp = cp + strsp * Len(New Char)
        ep = cp + strlen * Len(New Char)

        Dim rp As IntPtr = IntPtr.Zero

        Dim strMatch As String = ""

        Try
            lRet = BoSubst(Pattern, strSub, Options, cp, sp, ep, Nothing, rp, sb)

            If lRet <= 0 Then
                strMatch = strTarget
            Else
                br = DirectCast(Marshal.PtrToStructure(rp, GetType(BREGEXP)), BREGEXP)
                ' A null output pointer is returned as an empty string.
                If br.outp = IntPtr.Zero Then
                    strMatch = ""
                Else
                    strMatch = Marshal.PtrToStringUni(br.outp)
                End If
            End If

        Catch ex As Exception
            strMatch = strTarget
        Finally
            If rp <> IntPtr.Zero Then BRegfree(rp)
        End Try
        Marshal.FreeHGlobal(cp)

        OngREReplace = Replace(strMatch, ChrW(2), "")
    End Function

    ''' <summary>
    ''' Builds the replacement text for each match separately and joins the results with ChrW(1),
    ''' the same separator NetREResult uses. Match positions come from OngREExe; BoSubst then runs
    ''' once per match over just that match's span.
    ''' </summary>
    Public Function OngREResult(ByVal strTarget As String, ByVal strReplace As String) As String
        Dim Options As String
        Dim cp As IntPtr
        Dim strsp As Integer
        Dim strlen As Integer
        Dim sp As IntPtr
        Dim ep As IntPtr
        Dim lRet As Integer
        Dim sb As New StringBuilder(80)
        Dim br As BREGEXP = New BREGEXP

        ' No "g" option here; each BoSubst call covers the span of a single match.
        Options = ""
        If IgnoreCase Then Options = "i"

        Dim strSub As String = strReplace
        ' Uses the same ChrW(2) placeholder as OngREReplace; it is stripped from the joined result
        ' at the end.
        If strSub = "" Then strSub = ChrW(2)

        Dim strMatch As String = OngREExe(strTarget)

        ' With no matches the result is an empty string, and the text is never copied to unmanaged
        ' memory.
        If strMatch = "" Then
            OngREResult = ""
            Exit Function
        End If

        Dim lpTexts() As String = Split(strMatch, vbCrLf)
        Dim i, j, k, l As Integer
        Dim itmp() As String
        Dim stmp As String

        strMatch = ""

        'テキストをコピーする
        cp = Marshal.StringToHGlobalUni(strTarget)

        ' Each line "l TAB j" gives the span l to l + j, and strlen is reused as the end index k.
        ' The buffer start cp is still passed as strstartp while sp and ep bound only the span:
        ' for "1 TAB 2", sp is cp + 2 bytes and ep is cp + 6 bytes.
        For i = 0 To UBound(lpTexts)
            itmp = Split(lpTexts(i), vbTab)
            l = CInt(itmp(0))
            j = CInt(itmp(1))
            k = l + j
            strsp = l
            strlen = k
            sp = cp + strsp * Len(New Char)
            ep = cp + strlen * Len(New Char)

            Dim rp As IntPtr = IntPtr.Zero

            Try
                lRet = BoSubst(Pattern, strSub, Options, cp, sp, ep, Nothing, rp, sb)

                If lRet <= 0 Then
                    ' If BoSubst finds no match in the span, the original text of the span is used
                    ' instead.
                    stmp = Mid(strTarget, l + 1, j)
                Else
                    br = DirectCast(Marshal.PtrToStructure(rp, GetType(BREGEXP)), BREGEXP)
                    If br.outp = IntPtr.Zero Then
                        stmp = ""
                    Else
                        stmp = Marshal.PtrToStringUni(br.outp)
                    End If
                End If
                ' ChrW(1) goes before every entry but the first. A pass whose call throws adds
                ' nothing, not even a separator.
                If i > 0 Then
                    strMatch = strMatch & ChrW(1)
                End If
                strMatch = strMatch & stmp

            Catch ex As Exception

            Finally
                If rp <> IntPtr.Zero Then BRegfree(rp)
            End Try
        Next i
        Marshal.FreeHGlobal(cp)

        OngREResult = Replace(strMatch, ChrW(2), "")
    End Function

    ''' <summary>
    ''' Installs the add-in at strPath into the running Excel on a background task, so the call
    ''' returns at once. The add-in named "Excelre" is then switched off and on again so Excel
    ''' reloads it.
    ''' </summary>
    Public Sub NetREInst(ByVal strPath As String)

        Task.Run(Sub()

                     Dim app As Object = Nothing
                     Dim books As Object = Nothing
                     Dim bk As Object = Nothing
                     Dim addins As Object = Nothing
                     Dim ad As Object = Nothing
                     Dim p As Object = Nothing

                     Try
                         ' GetObject with no path attaches to an Excel instance that is already
                         ' running.
                         app = GetObject(Nothing, "Excel.Application")

                         books = app.WorkBooks

                         ' Opens a new blank workbook when none is open, before the Addins
                         ' collection is used.
                         If books.Count = 0 Then bk = books.Add

                         addins = app.Addins

                         ad = addins.Add(strPath)

                         p = addins("Excelre")
                         p.Installed = False
                         p.Installed = True


                     Catch ex As Exception
                         ' After any failure the code waits 250 ms and tries the off-and-on toggle
                         ' once more.
                         Thread.Sleep(250)

                         p = addins("Excelre")
                         p.Installed = False
                         p.Installed = True

                     Finally
                         ' Each reference obtained above is released through ReleaseCOMObj; any
                         ' still Nothing is skipped.
                         ReleaseCOMObj(bk)
                         ReleaseCOMObj(books)
                         ReleaseCOMObj(ad)
                         ReleaseCOMObj(p)
                         ReleaseCOMObj(addins)
                         ReleaseCOMObj(app)
                     End Try

                 End Sub)
    End Sub

    ''' <summary>
    ''' On a background task, opens the workbook at strPath1 read-only without updating links.
    ''' Unless bolRAU is True it then adds and reloads the add-in at strPath2, and it shows a
    ''' completion message in the language chosen by bolEnglish.
    ''' </summary>
    Public Sub NetREUpdt(ByVal strPath1 As String, ByVal strPath2 As String, ByVal bolEnglish As Boolean, ByVal bolRAU As Boolean)

        Task.Run(Sub()

                     Dim app As Object = Nothing
                     Dim books As Object = Nothing
                     Dim bk As Object = Nothing
                     Dim addins As Object = Nothing
                     Dim ad As Object = Nothing
                     Dim p As Object = Nothing
                     Dim swEnd As Boolean = False

                     Try
                         app = GetObject(Nothing, "Excel.Application")

                         books = app.WorkBooks

                         ' Workbooks.Open positional arguments: UpdateLinks False, ReadOnly True.
                         ' A failure is retried once after 250 ms.
                         bk = books.Open(strPath1, False, True)

                     Catch ex As Exception
                         Thread.Sleep(250)

                         bk = books.Open(strPath1, False, True)

                     Finally
                         ' The add-in step sits in the outer Finally, so it runs whether or not
                         ' opening the workbook succeeded.
                         Try
                             If bolRAU = False Then

                                 addins = app.Addins

                                 ad = addins.Add(strPath2)

                                 p = addins("Excelre")
                                 p.Installed = False
                                 p.Installed = True

                             End If
                             swEnd = True

                         Catch ex As Exception
                             If bolRAU = False Then
                                 Thread.Sleep(250)

                                 p = addins("Excelre")
                                 p.Installed = False
                                 p.Installed = True
                             End If
                             ' swEnd is set on both paths, so the message appears unless the retry
                             ' itself throws.
                             swEnd = True
                         Finally
                             If bolRAU = False Then
                                 ReleaseCOMObj(ad)
                                 ReleaseCOMObj(p)
                                 ReleaseCOMObj(addins)
                             End If
                             If swEnd = True Then

                                 If bolEnglish = True Then
                                     MsgBox("Has completed auto update.", vbOKOnly, "Regular Expression Find")
                                 Else
                                     MsgBox("自動更新が完了しました。", vbOKOnly, "正規表現検索")
                                 End If
                             End If
                         End Try

                         ' Workbook, collection and application references are released only after
                         ' the add-in step; releasing them does not close the workbook in Excel.
                         ReleaseCOMObj(bk)
                         ReleaseCOMObj(books)
                         ReleaseCOMObj(app)
                     End Try

                 End Sub)
    End Sub

    ''' <summary>
    ''' Opens the workbook at strPath read-only on a background task, in a new Excel instance when
    ''' bolNew is True or in the running one otherwise. Errors are swallowed, and every reference is
    ''' released.
    ''' </summary>
    Public Sub NetRETask(strPath As String, ByVal bolNew As Boolean)
        Task.Run(Sub()
                     Dim app As Object = Nothing

                     Dim bk As Object = Nothing
                     Dim books As Object = Nothing

                     Try
                         If bolNew = True Then
                             app = CreateObject("Excel.Application")
                             app.Visible = True
                             app.Visible = False
                         Else
                             app = GetObject(Nothing, "Excel.Application")
                         End If

                         books = app.WorkBooks

                         bk = books.Open(strPath, False, True)

                     Catch ex As Exception

                     Finally
                         ReleaseCOMObj(bk)
                         ReleaseCOMObj(books)
                         ReleaseCOMObj(app)
                     End Try

                 End Sub)
    End Sub

    ''' <summary>
    ''' The parameter is generic and ByRef so the caller's own variable ends up Nothing.
    ''' FinalReleaseComObject drops every runtime-callable-wrapper reference at once; objects that
    ''' are not COM objects are only cleared, and a Nothing argument returns at once.
    ''' </summary>
    Friend Shared Sub ReleaseCOMObj(Of T As Class)(ByRef objCom As T)
        If objCom Is Nothing Then Return
        Try
            If Marshal.IsComObject(objCom) Then
                Marshal.FinalReleaseComObject(objCom)
            End If
        Finally
            objCom = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' .NET-engine counterpart to OngRETest. objREG is typed Object, so its members are bound late
    ''' at run time.
    ''' </summary>
    Public Function NetRETest(ByVal strTarget As String) As Boolean

        Dim objREG As Object

        If IgnoreCase Then
            objREG = New Regex(Pattern, RegexOptions.IgnoreCase)
        Else
            objREG = New Regex(Pattern)
        End If

        NetRETest = objREG.IsMatch(strTarget)

        objREG = Nothing

    End Function

    ''' <summary>
    ''' Uses the same "index TAB length" CRLF format as OngREExe. Regex.Matches advances past
    ''' zero-length matches itself, so no manual start handling is needed.
    ''' </summary>
    Public Function NetREExe(ByVal strTarget As String) As String
        Dim objREG As Object
        If IgnoreCase Then
            objREG = New Regex(Pattern, RegexOptions.IgnoreCase)
        Else
            objREG = New Regex(Pattern)
        End If
        Dim m As MatchCollection = objREG.Matches(strTarget)
        Dim i As Long
        Dim strMatch As String = ""
        For i = 0 To m.Count - 1
            If i > 0 Then strMatch = strMatch & vbCrLf
            strMatch = strMatch & m(i).Index & vbTab & m(i).Length
        Next
        m = Nothing
        objREG = Nothing
        NetREExe = strMatch

    End Function

    ''' <summary>
    ''' IDX1 counts matches from 1. Groups.Count includes group 0, so for "(a)(b)" it is 3 and IDX2
    ''' may go up to 2.
    ''' </summary>
    Public Function NetRETest2(ByVal strTarget As String, ByVal IDX1 As Long, ByVal IDX2 As Long) As Boolean

        Dim objREG As Object
        If IgnoreCase Then
            objREG = New Regex(Pattern, RegexOptions.IgnoreCase)
        Else
            objREG = New Regex(Pattern)
        End If
        Dim m As MatchCollection = objREG.Matches(strTarget)

        NetRETest2 = False

        ' AndAlso short-circuits, so m(IDX1 - 1) is read only after IDX1 is known to be in range.
        If IDX1 >= 1 AndAlso IDX1 <= m.Count AndAlso IDX2 <= m(IDX1 - 1).Groups.Count - 1 Then
            NetRETest2 = True
        End If


        m = Nothing
        objREG = Nothing
    End Function

    Public Function NetREExe2(ByVal strTarget As String, ByVal IDX1 As Long, ByVal IDX2 As Long) As String

        Dim objREG As Object
        If IgnoreCase Then
            objREG = New Regex(Pattern, RegexOptions.IgnoreCase)
        Else
            objREG = New Regex(Pattern)
        End If
        Dim m As MatchCollection = objREG.Matches(strTarget)

        NetREExe2 = ""

        If IDX1 >= 1 AndAlso IDX1 <= m.Count AndAlso IDX2 <= m(IDX1 - 1).Groups.Count - 1 Then
            ' Groups(0) is the whole match; a group that took no part in the match gives an empty
            ' Value.
            NetREExe2 = m(IDX1 - 1).Groups(CInt(IDX2)).Value
        End If


        m = Nothing
        objREG = Nothing
    End Function

    ''' <summary>
    ''' Regex.Replace rewrites every match and expands substitutions such as $1 in strReplace.
    ''' </summary>
    Public Function NetREReplace(ByVal strTarget As String, ByVal strReplace As String) As String
        Dim objREG As Object
        If IgnoreCase Then
            objREG = New Regex(Pattern, RegexOptions.IgnoreCase)
        Else
            objREG = New Regex(Pattern)
        End If
        NetREReplace = objREG.Replace(strTarget, strReplace)
        objREG = Nothing
    End Function

    ''' <summary>
    ''' Match.Result expands strReplace against each match on its own. Results are joined by
    ''' ChrW(1), as in OngREResult, and no matches gives an empty string.
    ''' </summary>
    Public Function NetREResult(ByVal strTarget As String, ByVal strReplace As String) As String
        Dim objREG As Object
        If IgnoreCase Then
            objREG = New Regex(Pattern, RegexOptions.IgnoreCase)
        Else
            objREG = New Regex(Pattern)
        End If
        Dim m As MatchCollection = objREG.Matches(strTarget)
        Dim i As Long
        Dim strMatch As String = ""
        For i = 0 To m.Count - 1
            If i > 0 Then strMatch = strMatch & ChrW(1)
            strMatch = strMatch & m(i).Result(strReplace)
        Next
        m = Nothing
        objREG = Nothing
        NetREResult = strMatch
    End Function

    ''' <summary>
    ''' Public entry point for COM callers; builds a fresh task pane.
    ''' </summary>
    Public Sub OpenCTP()
        CreateCTP()
    End Sub

    ''' <summary>
    ''' Shared, so it can close the pane without an instance; it expects a pane to exist.
    ''' </summary>
    Public Shared Sub CloseCTP()
        DisposeCTP()
    End Sub

    ''' <summary>
    ''' Reads the ini first so swEnglish picks the pane title. It then replaces any existing pane
    ''' with a new UserControl1 pane docked right, 290 wide and shown.
    ''' </summary>
    Private Sub CreateCTP()
        ReadIni()

        Dim strTitle As String
        If swEnglish = True Then
            strTitle = "RegEx Search"
        Else
            strTitle = "正規表現検索"
        End If

        Try
            ' An earlier pane, shown or hidden, is deleted before a new one is made. Finally still
            ' creates the new pane if closing throws.
            If ctp IsNot Nothing Then CloseCTP()
        Finally
            uc = New UserControl1
            ctp = CustomTaskPaneFactory.CreateCustomTaskPane(uc, strTitle)
            With ctp
                .DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
                .Width = 290
                .Visible = True
            End With
        End Try

    End Sub

    ''' <summary>
    ''' Hides the pane before deleting it, then clears the shared field so CreateCTP sees that no
    ''' pane is left.
    ''' </summary>
    Private Shared Sub DisposeCTP()
        ctp.Visible = False
        ctp.Delete()
        ctp = Nothing
    End Sub

    ''' <summary>
    ''' Loads settings into the shared fields from Excelre.ini, found in the folder of the installed
    ''' add-in named "Excelre". Only lines starting with a known key change anything; other lines
    ''' and missing keys leave earlier values in place.
    ''' </summary>
    Friend Shared Sub ReadIni()
        Dim app As Object = GetObject(Nothing, "Excel.Application")
        Dim objAddin As Object = app.Addins("Excelre")
        ' The COM references are released as soon as the path is known, before the file is read.
        Dim strIniPath As String = CStr(objAddin.Path & "\Excelre.ini")

        ReleaseCOMObj(objAddin)
        ReleaseCOMObj(app)

        ' FreeFile gives an unused file number for the FileOpen and LineInput calls; FileClose at
        ' the end releases it.
        Dim intFree As Integer = FreeFile()
        FileOpen(intFree, strIniPath, OpenMode.Input)
        Dim strLine As String
        Dim lngIdx As Long

        Do While Not EOF(intFree)
            strLine = LineInput(intFree)

            ' InStr(...) = 1 tests that the line starts with the key. The switch reads only the
            ' last character, so "ENGLISH=1" sets True and any other ending sets False.
            If InStr(strLine, "ENGLISH=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swEnglish = False
                    Case "1"
                        swEnglish = True
                    Case Else
                        swEnglish = False
                End Select

            ElseIf Left(strLine, 5) = "FTEXT" And IsNumeric(Mid(strLine, 6, 2)) And Mid(strLine, 8, 1) = "=" Then

                ' The two digits after FTEXT give the key number, stored one lower: "FTEXT03=abc"
                ' puts "abc" in arFtxt(2). A line ending at "=" leaves the slot unchanged.
                lngIdx = CLng(Mid(strLine, 6, 2)) - 1
                If Len(strLine) > 8 Then
                    arFtxt(lngIdx) = Right(strLine, Len(strLine) - 8)
                End If

            ElseIf Left(strLine, 5) = "RTEXT" And IsNumeric(Mid(strLine, 6, 2)) And Mid(strLine, 8, 1) = "=" Then

                ' RTEXT numbers are used as the slot index as written, so "RTEXT03=x" fills
                ' arRtxt(3).
                lngIdx = CLng(Mid(strLine, 6, 2))
                If Len(strLine) > 8 Then
                    arRtxt(lngIdx) = Right(strLine, Len(strLine) - 8)
                End If

            ElseIf InStr(strLine, "NRE=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swNRE = False
                    Case "1"
                        swNRE = True
                    Case Else
                        swNRE = False
                End Select

            ElseIf InStr(strLine, "ORE=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swORE = False
                    Case "1"
                        swORE = True
                    Case Else
                        swORE = False
                End Select

            ElseIf InStr(strLine, "UPLOW=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swUpLow = False
                    Case "1"
                        swUpLow = True
                    Case Else
                        swUpLow = False
                End Select

            ElseIf InStr(strLine, "REPASK=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swAsk = False
                    Case "1"
                        swAsk = True
                    Case Else
                        swAsk = False
                End Select

            ElseIf InStr(strLine, "BOOK=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swBook = False
                    Case "1"
                        swBook = True
                    Case Else
                        swBook = False
                End Select

            ElseIf InStr(strLine, "GREPFL=") = 1 Then
                ' Everything after the seven characters of "GREPFL=" becomes strGrepFl; an empty
                ' value keeps the previous one.
                If Len(strLine) > 7 Then
                    strGrepFl = Right(strLine, Len(strLine) - 7)
                End If

            ElseIf Left(strLine, 5) = "DTEXT" And IsNumeric(Mid(strLine, 6, 2)) And Mid(strLine, 8, 1) = "=" Then

                ' As with RTEXT, the DTEXT number is the slot index as written.
                lngIdx = CLng(Mid(strLine, 6, 2))

                If Len(strLine) > 8 Then
                    arDtxt(lngIdx) = Right(strLine, Len(strLine) - 8)
                End If

            ElseIf InStr(strLine, "GREPSUB=") = 1 Then
                Select Case Right(strLine, 1)
                    Case "0"
                        swGrepSub = False
                    Case "1"
                        swGrepSub = True
                    Case Else
                        swGrepSub = False
                End Select

            End If

        Loop

        FileClose(intFree)

    End Sub

End Class
