Imports System.DirectoryServices

''' <summary>
''' The ComClass attribute exposes the public members of this class to COM clients under the given
''' class identifier.
''' </summary>
<ComClass("76AAC39A-E4D1-4d95-A58C-030B7F215493")> _
Public Class Misc
    Inherits HexObj

    ''' <summary>
    ''' A late-bound panel website object, created once per instance in the constructor. Only
    ''' Get329Docs and Set329Docs use it, to read and write the DEFAULTDOCS site configuration.
    ''' </summary>
    Dim oWebsite

    Public Sub New()
        MyBase.New(False)
        oWebsite = CreateObject("HELM.CWebsite")
    End Sub

    Public Sub Close()
        MyBase.Close()
    End Sub

    ''' <summary>
    ''' These are thin public wrappers that re-expose base-class lookups to COM callers; the logic
    ''' lives in HexObj.
    ''' </summary>
    Public Function GetIISSite(ByVal DomainName As String, ByVal ServerName As String) As String
        Return MyBase.GetIISSite(DomainName, ServerName)
    End Function
    Public Function ServerName(ByVal DomainName As String)
        Return MyBase.ServerName(DomainName)
    End Function
    Public Function ServerNetBiosName(ByVal DomainName As String)
        Return MyBase.ServerNetBiosName(DomainName)
    End Function

    ''' <summary>
    ''' Returns the site's document list as the panel stores it, one name per line with CRLF between
    ''' names. GetDataListValue pulls the DefaultDocs entry out of the configuration result and
    ''' falls back to "".
    ''' </summary>
    Private Function Get329Docs(ByVal DomainId As Integer) As String
        Return GetDataListValue(oWebsite.GetSiteConfigurationEx(DomainId, "DEFAULTDOCS"), "DefaultDocs", "")
    End Function
    ''' <summary>
    ''' Writes the whole CRLF-separated list back in one call, replacing what was stored, so callers
    ''' rebuild the full list before calling.
    ''' </summary>
    Private Function Set329Docs(ByVal DomainId As Integer, ByVal Docs As String) As String
        oWebsite.SetSiteConfigurationEx(DomainId, "DEFAULTDOCS", Docs)
    End Function

    ''' <summary>
    ''' Inserts Doc just before the first entry equal to AboveDoc, ignoring case, or appends it when
    ''' nothing matches. Every failure, including an unavailable module, goes to WriteError and is
    ''' not rethrown, so the caller cannot tell success from failure.
    ''' </summary>
    Public Sub AddDocument(ByVal DomainName As String, ByVal SiteId As String, ByVal ServerName As String, ByVal Doc As String, ByVal AboveDoc As String)
        Try

            If Not ModuleAvailable("defaultdocs") Then Throw New Exception("Module Unavailable")

            ' With Cfg.Ver329 set, the list lives in the panel's site configuration as
            ' CRLF-separated lines. Otherwise it is the comma-separated DefaultDoc property in the
            ' IIS metabase.
            If Cfg.Ver329 Then
                Dim DomainId As Integer
                Dim DomainObj
                DomainObj = CreateObject("HELM.CDomain")
                ' SearchEx by domain name returns a recordset whose DomainId field keys the site
                ' configuration. The recordset is closed as soon as the ID is read.
                With DomainObj.SearchEx(, , , DomainName)
                    DomainId = CInt(!DomainId.Value)
                    .Close()
                End With
                Dim SiteDocs As String = Get329Docs(DomainId)
                ' Strips the hex_nothing marker wherever it sits: at the start, at the end or
                ' alone. Without this, an emptied list would keep the marker next to the new
                ' document.
                SiteDocs = SiteDocs.Replace("hex_nothing" & vbCrLf, "")
                SiteDocs = SiteDocs.Replace(vbCrLf & "hex_nothing", "")
                SiteDocs = SiteDocs.Replace("hex_nothing", "")
                Dim scdocs() As String = Split(SiteDocs, vbCrLf)
                ' The array has one slot more than the list, which holds exactly one insertion. If
                ' AboveDoc matches twice, the second insertion raises an index exception, which is
                ' logged, and nothing is saved.
                Dim sadocs(scdocs.GetUpperBound(0) + 1) As String
                Dim sx, sy As Integer

                sy = 0
                ' Example: entries a, b, c with AboveDoc b and Doc x give a, x, b, c. The index sy
                ' ends at 4 while sx ends at 3.
                For sx = 0 To scdocs.GetUpperBound(0)
                    If scdocs(sx).ToLower = AboveDoc.ToLower Then
                        sadocs(sy) = Doc
                        sy += 1
                    End If
                    sadocs(sy) = scdocs(sx)
                    sy += 1
                Next
                ' After the loop, sx equals the entry count, and sy equals it only if no insertion
                ' happened. In that case Doc fills the last slot and is appended, so a, b, c with
                ' no match gives a, b, c, x.
                If sy = sx Then sadocs(sy) = Doc

                Set329Docs(DomainId, String.Join(vbCrLf, sadocs))

                Exit Sub
            End If

            ' This ADSI path points at the site's root virtual directory, which holds the
            ' site-level DefaultDoc value.
            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & SiteId & "/Root"

            Dim SiteEntry As New DirectoryEntry(MetaPath)
            Dim DocsProperty As PropertyValueCollection = SiteEntry.Properties("DefaultDoc")
            ' A site with no value of its own is seeded with the service-level list, so the edit
            ' starts from the list the site currently falls back to.
            If DocsProperty.Count = 0 Then DocsProperty.Add(GetDefaultDefaultDocuments(DomainName, ServerName))

            ' Only the first value is read, because the whole list is one comma-separated string.
            Dim Docs As String = DocsProperty(0)
            Docs = Docs.Replace("hex_nothing" & ",", "")
            Docs = Docs.Replace("," & "hex_nothing", "")
            Docs = Docs.Replace("hex_nothing", "")

            Dim cdocs() As String = Split(Docs, ",")
            Dim adocs(cdocs.GetUpperBound(0) + 1) As String
            Dim x, y As Integer

            y = 0
            For x = 0 To cdocs.GetUpperBound(0)
                If cdocs(x).ToLower = AboveDoc.ToLower Then
                    adocs(y) = Doc
                    y += 1
                End If
                adocs(y) = cdocs(x)
                y += 1
            Next
            If y = x Then adocs(y) = Doc

            ' The list is written back as one comma-joined string. A trailing comma, left when the
            ' last slot is empty, is cut off before committing.
            SiteEntry.Properties("DefaultDoc")(0) = Trim(Join(adocs, ","))

            If Right(SiteEntry.Properties("DefaultDoc")(0), 1) = "," Then
                SiteEntry.Properties("DefaultDoc")(0) = Left(SiteEntry.Properties("DefaultDoc")(0), Len(SiteEntry.Properties("DefaultDoc")(0)) - 1)
            End If

            ' Nothing reaches the metabase until CommitChanges, so an exception raised earlier
            ' leaves the stored list as it was.
            SiteEntry.CommitChanges()

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the entries equal to Doc, ignoring case. The target array has one slot fewer than
    ''' the list, so Doc must be present. If it is absent, the copy runs out of slots, the exception
    ''' is logged and nothing is written.
    ''' </summary>
    Public Sub RemoveDocument(ByVal DomainName As String, ByVal SiteId As String, ByVal ServerName As String, ByVal Doc As String)
        Try

            If Not ModuleAvailable("defaultdocs") Then Throw New Exception("Module Unavailable")

            If Cfg.Ver329 Then
                Dim DomainId As Integer
                Dim DomainObj
                DomainObj = CreateObject("HELM.CDomain")
                With DomainObj.SearchEx(, , , DomainName)
                    DomainId = CInt(!DomainId.Value)
                    .Close()
                End With
                Dim SiteDocs As String = Get329Docs(DomainId)
                Dim scdocs() As String = Split(SiteDocs, vbCrLf)
                Dim sadocs() As String
                Dim sx, sy As Integer

                ' A list holding only Doc becomes empty. Here that is an empty CRLF string, while
                ' the IIS branch stores the hex_nothing marker.
                If scdocs.Length = 0 Or (scdocs.Length = 1 And scdocs(0).ToLower = Doc.ToLower) Then
                    ReDim sadocs(-1)
                Else
                    ReDim sadocs(scdocs.GetUpperBound(0) - 1)
                    sy = 0
                    For sx = 0 To scdocs.GetUpperBound(0)
                        If scdocs(sx).ToLower <> Doc.ToLower Then
                            sadocs(sy) = scdocs(sx)
                            sy += 1
                        End If
                    Next
                End If

                Set329Docs(DomainId, String.Join(vbCrLf, sadocs))

                Exit Sub
            End If

            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & SiteId & "/Root"

            Dim SiteEntry As New DirectoryEntry(MetaPath)
            Dim DocsProperty As PropertyValueCollection = SiteEntry.Properties("DefaultDoc")
            If DocsProperty.Count = 0 Then DocsProperty.Add(GetDefaultDefaultDocuments(DomainName, ServerName))

            Dim Docs As String = DocsProperty(0)

            Docs = Docs.Replace("hex_nothing" & ",", "")
            Docs = Docs.Replace("," & "hex_nothing", "")
            Docs = Docs.Replace("hex_nothing", "")

            Dim cdocs() As String = Split(Docs, ",")
            Dim adocs() As String
            Dim x, y As Integer

            If cdocs.Length = 0 Or (cdocs.Length = 1 And cdocs(0).ToLower = Doc.ToLower) Then
                ' Writing the marker keeps a value on the site. Clearing the property instead
                ' would drop Count to zero, and the next edit would reseed the site from the
                ' service-level list, bringing back the removed documents. GetDefaultDocuments
                ' reports the marker as "nd".
                SiteEntry.Properties("DefaultDoc")(0) = "hex_nothing"
            Else
                ReDim adocs(cdocs.GetUpperBound(0) - 1)
                y = 0
                For x = 0 To cdocs.GetUpperBound(0)
                    If cdocs(x).ToLower <> Doc.ToLower Then
                        adocs(y) = cdocs(x)
                        y += 1
                    End If
                Next
                SiteEntry.Properties("DefaultDoc")(0) = Join(adocs, ",")
            End If

            SiteEntry.CommitChanges()

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps Doc with the entry above it when Up is set, or with the entry below it otherwise, and
    ''' acts only on the first case-insensitive match. If Doc is absent, the order is written back
    ''' unchanged. Moving the first entry up or the last entry down indexes outside the array; the
    ''' exception is logged and nothing is saved.
    ''' </summary>
    Public Sub MoveDocument(ByVal DomainName As String, ByVal SiteId As String, ByVal ServerName As String, ByVal Doc As String, ByVal Up As Boolean)
        Try

            If Not ModuleAvailable("defaultdocs") Then Throw New Exception("Module Unavailable")

            If Cfg.Ver329 Then
                Dim DomainId As Integer
                Dim DomainObj
                DomainObj = CreateObject("HELM.CDomain")
                With DomainObj.SearchEx(, , , DomainName)
                    DomainId = CInt(!DomainId.Value)
                    .Close()
                End With
                Dim SiteDocs As String = Get329Docs(DomainId)
                Dim scdocs() As String = Split(SiteDocs, vbCrLf)
                Dim sx As Integer
                Dim SiteSwapHold As String
                Dim SiteSwapHold2 As String

                For sx = 0 To scdocs.GetUpperBound(0)
                    If scdocs(sx).ToLower = Doc.ToLower Then
                        If Up Then
                            SiteSwapHold = scdocs(sx)
                            ' Example: a, b, c with Doc c and Up set gives a, c, b, and Exit For
                            ' stops the swapped entry being found again.
                            scdocs(sx) = scdocs(sx - 1)
                            scdocs(sx - 1) = SiteSwapHold
                            Exit For
                        Else
                            SiteSwapHold2 = scdocs(sx)
                            scdocs(sx) = scdocs(sx + 1)
                            scdocs(sx + 1) = SiteSwapHold2
                            Exit For
                        End If
                    End If
                Next

                Set329Docs(DomainId, String.Join(vbCrLf, scdocs))

                Exit Sub
            End If

            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & SiteId & "/Root"

            Dim SiteEntry As New DirectoryEntry(MetaPath)
            Dim DocsProperty As PropertyValueCollection = SiteEntry.Properties("DefaultDoc")
            If DocsProperty.Count = 0 Then DocsProperty.Add(GetDefaultDefaultDocuments(DomainName, ServerName))

            Dim Docs As String = DocsProperty(0)
            Dim x As Integer
            Dim SwapHold As String
            Dim SwapHold2 As String

            Docs = Docs.Replace("hex_nothing" & ",", "")
            Docs = Docs.Replace("," & "hex_nothing", "")
            Docs = Docs.Replace("hex_nothing", "")

            Dim cdocs() As String = Split(Docs, ",")

            For x = 0 To cdocs.GetUpperBound(0)
                If cdocs(x).ToLower = Doc.ToLower Then
                    If Up Then
                        SwapHold = cdocs(x)
                        cdocs(x) = cdocs(x - 1)
                        cdocs(x - 1) = SwapHold
                        Exit For
                    Else
                        SwapHold2 = cdocs(x)
                        cdocs(x) = cdocs(x + 1)
                        cdocs(x + 1) = SwapHold2
                        Exit For
                    End If
                End If
            Next

            ' The marker was stripped above, so the committed string holds only the real entries
            ' in their new order.
            SiteEntry.Properties("DefaultDoc")(0) = Join(cdocs, ",")
            SiteEntry.CommitChanges()
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the site to the server-wide list in whichever store the configuration selects.
    ''' </summary>
    Public Sub ReturnToDefaultDocuments(ByVal DomainName As String, ByVal SiteID As String, ByVal ServerName As String)
        Try

            If Not ModuleAvailable("defaultdocs") Then Throw New Exception("Module Unavailable")

            If Cfg.Ver329 Then
                Dim DomainId As Integer
                Dim DomainObj
                DomainObj = CreateObject("HELM.CDomain")
                With DomainObj.SearchEx(, , , DomainName)
                    DomainId = CInt(!DomainId.Value)
                    .Close()
                End With

                ' The service-level list is comma-separated, while the panel configuration expects
                ' CRLF between names, so the commas are converted before the list is stored.
                Set329Docs(DomainId, GetDefaultDefaultDocuments(DomainName, ServerName).Replace(",", vbCrLf))
                Exit Sub
            End If

            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & SiteID & "/Root"

            Dim SiteEntry As New DirectoryEntry(MetaPath)
            ' Clearing the site's own DefaultDoc value drops its Count to zero. The next
            ' AddDocument, RemoveDocument or MoveDocument then starts again from the service-level
            ' list.
            SiteEntry.Properties("DefaultDoc").Clear()

            SiteEntry.CommitChanges()

        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the DefaultDoc value at the W3SVC service level, which is the list sites fall back to.
    ''' Any failure, including an empty collection, yields "" after logging, and the document
    ''' methods would then seed a site with that "".
    ''' </summary>
    Public Function GetDefaultDefaultDocuments(ByVal DomainName As String, ByVal ServerName As String) As String
        Try

            If Not ModuleAvailable("defaultdocs") Then Throw New Exception("Module Unavailable")

            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC"
            Dim SiteEntry As New DirectoryEntry(MetaPath)
            Dim DocsProperty As PropertyValueCollection = SiteEntry.Properties("DefaultDoc")
            Return DocsProperty(0)
        Catch ex As Exception
            WriteError(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the list comma-separated in both branches, so callers see one format. In the IIS
    ''' branch, a site without its own DefaultDoc returns "", and the hex_nothing marker comes back
    ''' as "nd".
    ''' </summary>
    Public Function GetDefaultDocuments(ByVal DomainName As String, ByVal SiteID As String, ByVal ServerName As String) As String
        Try

            If Not ModuleAvailable("defaultdocs") Then Throw New Exception("Module Unavailable")

            If Cfg.Ver329 Then
                Dim DomainId As Integer
                Dim DomainObj
                DomainObj = CreateObject("HELM.CDomain")
                With DomainObj.SearchEx(, , , DomainName)
                    DomainId = CInt(!DomainId.Value)
                    .Close()
                End With

                Return Get329Docs(DomainId).Replace(vbCrLf, ",")
            End If

            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & SiteID & "/Root"

            Dim SiteEntry As New DirectoryEntry(MetaPath)
            Dim DocsProperty As PropertyValueCollection

            If SiteEntry.Properties.Contains("DefaultDoc") Then
                DocsProperty = SiteEntry.Properties("DefaultDoc")
                Dim Ans As String = DocsProperty(0)
                Ans = Ans.Replace("hex_nothing" & ",", "nd")
                Ans = Ans.Replace("," & "hex_nothing", "nd")
                Ans = Ans.Replace("hex_nothing", "nd")
                Return Ans
            End If

            Return ""
        Catch ex As Exception
            WriteError(ex)
            Return ""
        End Try
    End Function

    Public Function GetTempURL(ByVal DomainName As String) As String
        Try
            If Not ModuleAvailable("tempurl") Then Throw New Exception("Module Unavailable")

            Dim Retrieve As SqlClient.SqlCommand
            Dim TempURL As String
            Retrieve = Connection.CreateCommand
            Retrieve.CommandText = "SELECT D_TempURL FROM Hex_Domains WHERE D_DomainName=@DomainName"
            Retrieve.Parameters.Add(New SqlClient.SqlParameter("@DomainName", DomainName))
            TempURL = Retrieve.ExecuteScalar
            If TempURL Is Nothing Then TempURL = ""
            If TempURL.Length > 0 Then TempURL = "http://" & TempURL
            Return TempURL
        Catch ex As Exception
            WriteError(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gives the domain a temporary host named DomainName.TempDomain in three steps: an IIS
    ''' host-header binding, an optional DNS A record in the temporary zone, and the D_TempUrl
    ''' column. Steps already done are not undone when a later one fails.
    ''' </summary>
    Public Function AddTempURL(ByVal DomainName As String) As Boolean
        Dim TempDomain As String = ""
        ' Stage records the last step reached, so the second logged error says where the failure
        ' happened. The values are not in order: 7 is set between 3 and 4, around the IP mask
        ' lookup.
        Dim Stage As Integer = 0
        Dim SkipTempURLDNS As Boolean
        Try
            ProcessDomains()
            If Not ModuleAvailable("tempurl") Then Throw New Exception("Module Unavailable")

            Dim Retrieve As SqlClient.SqlCommand
            Retrieve = Connection.CreateCommand
            ' TempDomain is the admin-level tempdomain setting, the zone under which the temporary
            ' host is created.
            Retrieve.CommandText = "SELECT S_Value FROM Hex_Settings WHERE S_AccNum='admin' AND S_Id='tempdomain'"
            TempDomain = Retrieve.ExecuteScalar

            Retrieve.CommandText = "SELECT COUNT(*) FROM Hex_Settings WHERE S_AccNum='admin' AND S_Id='skiptempurldns' AND S_Value='1'"
            ' DNS is skipped only when a row holds the value '1'. The COUNT result is parsed to an
            ' integer before the comparison.
            SkipTempURLDNS = (Integer.Parse(Retrieve.ExecuteScalar) > 0)

            Stage = 1

            Dim IP As String = WebIP(DomainName)

            Stage = 2

            Dim DomainObj, IPObj, WebObj
            DomainObj = CreateObject("HELM.CDomain")
            Dim TempDomainId As Integer
            ' Both domain IDs are needed: the temporary domain's ID for the DNS record, and the
            ' customer domain's ID for the website IP.
            With DomainObj.SearchEx(, , , Trim(TempDomain))
                TempDomainId = CInt(!DomainId.Value)
                .Close()
            End With
            Dim DomainId As Integer
            With DomainObj.SearchEx(, , , Trim(DomainName))
                DomainId = CInt(!DomainId.Value)
                .Close()
            End With

            Stage = 3
            ' Example: DomainName d and TempDomain t give the host d.t. The same string becomes
            ' the binding host and the stored D_TempUrl.
            Dim Addon As String = DomainName + "." + TempDomain

            Dim ServerName As String = MyBase.ServerName(DomainName)
            ' This path is the site node itself, which holds ServerBindings, not the Root
            ' directory used by the document methods.
            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & MyBase.GetIISSite(DomainName, ServerName)

            Dim SiteEntry As New DirectoryEntry(MetaPath)

            Stage = 7

            IPObj = CreateObject("HELM.CIPAddress")
            WebObj = CreateObject("HELM.CWebsite")
            ' The binding address is the IPMask of the IP record assigned to the domain's website.
            Dim IPMask As String = IPObj.SearchEx(WebObj.GetWebSiteIPEx(DomainId))!IPMask.Value

            Stage = 4
            Dim BindingsColl As PropertyValueCollection = SiteEntry.Properties("ServerBindings")
            Dim Binding As String
            Dim AddToBinding As Boolean = True
            ' Bindings have the form IP:80:host. An existing binding that matches once lowercased
            ' and trimmed stops a duplicate from being added.
            For Each Binding In BindingsColl
                If Binding.ToLower.Trim = IPMask + ":80:" + Addon.ToLower Then
                    AddToBinding = False
                End If
            Next
            If AddToBinding Then
                BindingsColl.Add(IPMask + ":80:" + Addon)
            End If
            SiteEntry.CommitChanges()

            Stage = 5
            If Not SkipTempURLDNS Then
                Dim DNS
                DNS = CreateObject("Helm.cDNS")
                ' The A record is created for host DomainName inside the temporary zone and points
                ' at the address returned by WebIP.
                DNS.CreateARecordEx(TempDomainId, DomainName, IP, True)
            End If

            Stage = 6
            ' Retrieve is reused. The earlier SELECTs added no parameters, so only the two added
            ' here are bound.
            Retrieve.CommandText = "UPDATE Hex_Domains SET D_TempUrl=@TempUrl WHERE D_DomainName=@DomainName"
            Retrieve.Parameters.Add(New SqlClient.SqlParameter("@TempUrl", Addon))
            Retrieve.Parameters.Add(New SqlClient.SqlParameter("@DomainName", DomainName))
            ' Zero affected rows means there is no Hex_Domains row for the domain. The binding and
            ' DNS record already made stay in place.
            If Retrieve.ExecuteNonQuery < 1 Then Throw New Exception("Could not update the database correctly. SQL=" + Retrieve.CommandText)

            Return True
        Catch ex As Exception
            WriteError(ex)
            WriteError(New Exception("Above error occured on stage " & Stage & " using domain: " & TempDomain))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses AddTempURL using the stored D_TempUrl. The return value reports only whether a
    ''' matching binding was found and removed; the DNS and database steps do not change it.
    ''' </summary>
    Public Function RemoveTempURL(ByVal DomainName As String) As Boolean
        Try
            If Not ModuleAvailable("tempurl") Then Throw New Exception("Module Unavailable")

            Dim Retrieve As SqlClient.SqlCommand
            Retrieve = Connection.CreateCommand
            Retrieve.CommandText = "SELECT D_TempURL FROM Hex_Domains WHERE D_DomainName=@DomainName"
            Retrieve.Parameters.Add(New SqlClient.SqlParameter("@DomainName", DomainName))
            Dim TempURL As String

            TempURL = CStr(Retrieve.ExecuteScalar)

            ' The temporary zone is recovered by deleting "domainname." from the stored host. For
            ' example, d.t with DomainName d gives t.
            Dim TempDomain As String = TempURL.ToLower.Replace(DomainName.ToLower + ".", "")

            Dim IP As String = WebIP(DomainName)

            Dim DomainObj, IPObj, WebObj
            DomainObj = CreateObject("HELM.CDomain")
            Dim TempDomainId As Integer
            With DomainObj.SearchEx(, , , TempDomain, , )
                TempDomainId = CInt(!DomainId.Value)
                .Close()
            End With
            Dim DomainId As Integer
            With DomainObj.SearchEx(, , , Trim(DomainName))
                DomainId = CInt(!DomainId.Value)
                .Close()
            End With
            Dim ServerName As String = MyBase.ServerName(DomainName)
            Dim MetaPath As String = "IIS://" & ServerName & "/W3SVC/" & MyBase.GetIISSite(DomainName, ServerName)
            Dim SiteEntry As New DirectoryEntry(MetaPath)

            IPObj = CreateObject("HELM.CIPAddress")
            WebObj = CreateObject("HELM.CWebsite")
            Dim IPMask As String = IPObj.SearchEx(WebObj.GetWebSiteIPEx(DomainId))!IPMask.Value
            Dim BindingsColl As PropertyValueCollection = SiteEntry.Properties("ServerBindings")
            Dim Binding As String
            Dim RemovedBind As Boolean = False
            ' Only the first matching binding is removed. The loop exits right after Remove,
            ' because changing the collection would break the For Each enumeration.
            For Each Binding In BindingsColl
                If Binding.ToLower.Trim = IPMask + ":80:" + TempURL.ToLower Then
                    BindingsColl.Remove(Binding)
                    RemovedBind = True
                    Exit For
                End If
            Next
            SiteEntry.CommitChanges()

            Dim DNS As Object
            ' DNS removal failures are swallowed, so the database column is still cleared when the
            ' record is already gone.
            Try
                DNS = CreateObject("Helm.cDNS")
                DNS.RemoveARecordEx(TempDomainId, DomainName, IP, True)
            Catch
            End Try
            ' This UPDATE relies on the @DomainName parameter added for the earlier SELECT, which
            ' is still attached to Retrieve.
            Retrieve.CommandText = "UPDATE Hex_Domains SET D_TempUrl='' WHERE D_DomainName=@DomainName"
            Retrieve.ExecuteNonQuery()

            Return RemovedBind
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mails a support request to the support_mail setting. When that setting is empty or its
    ''' lookup throws, it falls back to AboveUser's SupportContactEmail property. The sender is the
    ''' user's primary e-mail, and the result is SendEmail's, or False after a logged exception.
    ''' </summary>
    Public Function RequestSupport(ByVal UserID As String, ByVal UserLevel As Integer, ByVal AboveUser As String, ByVal DomainName As String, ByVal Subject As String, ByVal BodyText As String) As Boolean
        Try

            If Not ModuleAvailable("support") Then Throw New Exception("Module Unavailable")

            Dim Query As New Main
            Query.Go()
            ' The Main instance is set up with the requesting user's ID, level and AboveUser
            ' before the setting is read.
            Query.SetInfo(UserID, UserLevel, AboveUser)

            Dim Dest As String = ""
            Try
                Dest = Query.HexSetting("support_mail", False, False)
            Catch
            End Try
            If Dest = "" Then
                Dim ObjUserProperty = CreateObject("HELM.CUserProperty")
                Dest = ObjUserProperty.SearchEx(AboveUser, "SupportContactEmail")
            End If

            Dim UserSearch = CreateObject("Helm.CUser")

            Dim ObjUser = UserSearch.SearchEx(UserID)

            Dim Email As String = ObjUser!PrimaryEmail.Value

            Subject = "Support Request from " & UserID & ": " & Subject

            ' The user's text is placed under a header giving the username, e-mail and domain,
            ' then a dashed separator, so the recipient sees who sent the request before reading
            ' it.
            BodyText = "A new support request has been received" + vbCrLf + _
                        "Username: " & UserID & vbCrLf + _
                        "E-Mail: " & Email & vbCrLf + _
                        "Domain Name: " + DomainName + vbCrLf + vbCrLf + _
                        "------------------------------------------------------------" & vbCrLf + _
                        BodyText

            ObjUser = Nothing

            Return SendEmail(Dest, Email, Subject, BodyText, False)
        Catch ex As Exception
            WriteError(ex)
            Return False
        End Try
    End Function

End Class
