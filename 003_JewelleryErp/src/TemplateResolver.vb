' Builds and caches a list of invoice template descriptors, then picks and instantiates a template
' for a company and document type. Descriptors come from reflection over loaded assemblies plus
' "*_Tmpl.vb" files on disk, and are sorted by name into one shared cache. ResolveTemplate tries
' the sp_PdfMapping stored procedure first, then the INVOICE_STYLE settings, then a default chosen
' by a document-type prefix. Every lookup goes through GetDiscoveredTemplates, which fills the
' cache on first use. First-match lookups therefore depend on that name order.
Imports System.IO
Imports System.Reflection
Imports JewelleryErp.Components.Pdf.Interfaces
Imports GarsaVia

Public Class TemplateResolver

    ''' <summary>
    ''' Shared across all callers and filled lazily. It is replaced only when forceRefresh is
    ''' passed, so template types loaded later stay unseen until then.
    ''' </summary>
    Private Shared _cachedTemplates As List(Of TemplateDescriptor) = Nothing

    Public Shared Function GetDiscoveredTemplates(Optional forceRefresh As Boolean = False) As List(Of TemplateDescriptor)
        ' Returns the cached list instance itself, not a copy.
        If _cachedTemplates IsNot Nothing AndAlso Not forceRefresh Then
            Return _cachedTemplates
        End If

        Dim list As New List(Of TemplateDescriptor)()


        ' Discover templates based on the interface
        Dim iType = GetType(IInvoiceTemplate)
        ' Only assemblies already loaded into the AppDomain are scanned, so a template assembly
        ' that has not been loaded yet is not discovered.
        Dim assemblies = AppDomain.CurrentDomain.GetAssemblies()
        Dim types As New List(Of Type)()
        For Each asm In assemblies
            Try
                ' GetTypes throws when some of an assembly's types fail to load (e.g. those built on
                ' WPF where it is absent); the types that did load are still searched. The empty
                ' Catch skips an assembly that cannot be read at all.
                Dim loaded As Type()
                Try
                    loaded = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    loaded = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                ' Keeps classes that implement IInvoiceTemplate and can be instantiated.
                ' Interfaces and abstract bases are dropped.
                Dim dtypes = loaded.Where(Function(t) iType.IsAssignableFrom(t) AndAlso Not t.IsInterface AndAlso Not t.IsAbstract)
                types.AddRange(dtypes)
            Catch
            End Try
        Next

        ' Drops any type that derives from another found type, so only the base-most
        ' implementations stay. If A implements the interface and B inherits A, both are found,
        ' but B.IsSubclassOf(A) removes B.
        Dim concreteTypes = types.Where(Function(t) Not types.Any(Function(other) other IsNot t AndAlso t.IsSubclassOf(other))).ToList()

        For Each t In concreteTypes
            ' The code is the short type name, so same-named types in different namespaces yield
            ' duplicate codes, and lookups take the first after sorting.
            Dim tCode = t.Name
            list.Add(New TemplateDescriptor() With {
                .Code = tCode,
                .Name = tCode,
                .Description = $"Dynamic template: {tCode}",
                .TemplateType = t
            })
        Next

        ' COMBINE: Also check for legacy files on disk as a fallback discovery
        Try
            Dim searchPaths = {
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Templates"),
                Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "Data", "Templates"),
                "G:\LIVE\05-REDSYS\ProjectERP\Data\Templates"
            }

            For Each basePath In searchPaths
                If Directory.Exists(basePath) Then
                    Dim files = Directory.GetFiles(basePath, "*_Tmpl.vb")
                    For Each f In files
                        ' Skip if we already found this code as a dynamic type
                        Dim fCode = Path.GetFileNameWithoutExtension(f).Trim()
                        ' Case-insensitive de-duplication against the type-based codes. The file
                        ' code keeps its "_Tmpl" suffix, so it only collides with a type named
                        ' that way. File-only descriptors have no TemplateType.
                        If Not list.Any(Function(templateDescriptor) templateDescriptor.Code.Equals(fCode, StringComparison.OrdinalIgnoreCase)) Then
                            list.Add(New TemplateDescriptor() With {
                                .Code = fCode,
                                .Name = fCode,
                                .Description = $"Template file: {Path.GetFileName(f)}"
                            })
                        End If
                    Next
                    ' Stops after the first existing directory, even if it holds no matching
                    ' files.
                    Exit For
                End If
            Next
        Catch
        End Try

        ' Name order is what every FirstOrDefault lookup below relies on.
        _cachedTemplates = list.OrderBy(Function(x) x.Name).ToList()
        Return _cachedTemplates
    End Function

    ''' <summary>
    ''' Resolves the correct template for a given company and document type.
    ''' Prioritizes project defaults (sp_PdfMapping), then personal preferences.
    ''' </summary>
    Public Shared Function ResolveTemplate(companyId As Integer, documentType As String) As IInvoiceTemplate
        Dim normalizedDocType = NormalizeDocType(documentType)
        
        ' ── 1. Try Project Default Mapping (Higher Priority) ──────────
        Try
            ' The mapping procedure receives these parameters as one JSON string. Template code
            ' and data are sent empty for the RESOLVE_STYLE mode.
            Dim searchKeys As New Dictionary(Of String, Object) From {
                {"p_OpMode", "RESOLVE_STYLE"},
                {"p_CompanyId", companyId},
                {"p_CompanyCode", DBHelper.CurrentCompany},
                {"p_DocumentType", normalizedDocType},
                {"p_TemplateCode", ""},
                {"p_data", ""}
            }
            Dim jsonData = GarsaVia.Utilities.SerializeJson(searchKeys)
            Dim ds = DBHelper.SelectSP("COMMON", "sp_PdfMapping", jsonData)
            
            ' Only the first row of the first table is read. A missing, null or blank TemplateCode
            ' falls through to step 2.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim row = ds.Tables(0).Rows(0)
                If row.Table.Columns.Contains("TemplateCode") AndAlso Not IsDBNull(row("TemplateCode")) Then
                    Dim code = row("TemplateCode").ToString().Trim()
                    If Not String.IsNullOrWhiteSpace(code) Then
                        ' GetTemplateByStyleCode falls back to the first typed template on an
                        ' unknown code. A mapped code therefore ends resolution here whenever any
                        ' typed template exists. An exception it throws is caught below and leads
                        ' to step 2.
                        Return GetTemplateByStyleCode(code)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Fall back to personal preferences if mapping fails
        End Try

        ' ── 2. Try Personal Preferences (ExecuteSettingsAdvanced: RESOLVE_STYLE) ──
        Try
            Dim searchKeys As New Dictionary(Of String, Object) From {
                {"CompanyId", companyId},
                {"DocumentType", normalizedDocType}
            }
            ' Unlike step 1, the column is not checked first. A result without TemplateCode throws
            ' and is swallowed by the Catch.
            Dim dt = DBHelper.ExecuteSettingsAdvanced("INVOICE_STYLE", "RESOLVE_STYLE", searchKeys)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)("TemplateCode")) Then
                Dim code = dt.Rows(0)("TemplateCode").ToString().Trim()
                If Not String.IsNullOrWhiteSpace(code) Then
                    Return GetTemplateByStyleCode(code)
                End If
            End If
        Catch ex As Exception
            ' Silently fall back to defaults if setting fetch fails
        End Try

        ' Reached when neither source yields a non-blank code, or both fail.
        Return GetDefaultTemplate(normalizedDocType)
    End Function

    Public Shared Function GetTemplateByStyleCode(styleCode As String) As IInvoiceTemplate
        Dim discovered = GetDiscoveredTemplates()
        ' Nothing is returned only when discovery found no descriptors at all.
        If discovered.Count = 0 Then Return Nothing

        If Not String.IsNullOrWhiteSpace(styleCode) Then
            Dim trimmedCode = styleCode.Trim()
            ' Matches exactly or with underscores ignored, both case-insensitively, so "ABC_1"
            ' matches a code "ABC1".
            Dim desc = discovered.FirstOrDefault(Function(t) t.Code.Equals(trimmedCode, StringComparison.OrdinalIgnoreCase) OrElse
                                                             t.Code.Replace("_", "").Equals(trimmedCode.Replace("_", ""), StringComparison.OrdinalIgnoreCase))
            ' File-only descriptors have no type and skip to the fallback. A CreateInstance
            ' failure, such as a missing parameterless constructor, is swallowed here.
            If desc IsNot Nothing AndAlso desc.TemplateType IsNot Nothing Then
                Try
                    Return CType(Activator.CreateInstance(desc.TemplateType), IInvoiceTemplate)
                Catch
                End Try
            End If
        End If

        ' Absolute fallback to any template
        Dim fallback = discovered.FirstOrDefault(Function(t) t.TemplateType IsNot Nothing)
        If fallback Is Nothing Then Return Nothing
        Return CType(Activator.CreateInstance(fallback.TemplateType), IInvoiceTemplate)
    End Function

    Public Shared Function GetDefaultTemplateCode(normalizedDocType As String) As String
        Dim discovered = GetDiscoveredTemplates()
        If discovered.Count = 0 Then Return ""

        ' Re-normalizes, so raw input also works: "delivery challan" becomes "DELIVERY_CHALLAN"
        ' and gets "Iss".
        Dim doc = NormalizeDocType(normalizedDocType)
        Dim prefix = ""

        ' Categorize document types
        Select Case doc
            Case "DELIVERY_CHALLAN", "ISSUE_VOUCHER", "ISSUE"
                prefix = "Iss"
            Case "BILL_OF_SUPPLY", "OLD_PURCHASE"
                prefix = "Spy"
            Case "PURCHASE_VOUCHER", "PURCHASE", "PURCHASE_INVOICE", "PURCHASE_ORDER", "PURCHASE_RETURN", "DEBIT_NOTE"
                prefix = "Pur"
            Case "CREDIT_NOTE"
                prefix = "Cdn"
            Case "SCHEME_PASSBOOK", "PASSBOOK", "SCHEME"
                prefix = "Scheme"
            ' This branch also catches "TAX_INVOICE", the normalized form of a blank type.
            Case Else
                ' Default to Sales for anything else
                prefix = "Sls"
        End Select

        ' Look for a template starting with the prefix (Case Insensitive)
        Dim defaultTemplate = discovered.FirstOrDefault(Function(t) t.Code.IndexOf(prefix, StringComparison.OrdinalIgnoreCase) >= 0)

        ' IndexOf matches the fragment anywhere in the code, not only at its start. The first such
        ' code in name order wins, and it may belong to a file-only descriptor.
        If defaultTemplate IsNot Nothing Then Return defaultTemplate.Code
        
        ' When nothing matches, the first descriptor overall is used. If it has no type,
        ' GetTemplateByStyleCode later falls back to the first typed one.
        Return discovered.First().Code
    End Function


    ''' <summary>
    ''' Returns Nothing only when discovery is empty or the chosen code and the fallback both yield
    ''' no typed template.
    ''' </summary>
    Public Shared Function GetDefaultTemplate(normalizedDocType As String) As IInvoiceTemplate
        Return GetTemplateByStyleCode(GetDefaultTemplateCode(normalizedDocType))
    End Function

    ''' <summary>
    ''' Maps a legacy template code to a discovered template code, or to the default for the document type.
    ''' </summary>
    Public Shared Function NormalizeLegacyCode(code As String, docType As String) As String
        ' A blank code goes straight to the document-type default.
        If String.IsNullOrWhiteSpace(code) Then Return GetDefaultTemplateCode(docType)

        Dim discovered = GetDiscoveredTemplates()

        ' Try to find a match by literal code
        Dim trimmedCode = code.Trim()
        ' Uses the same matching rule as GetTemplateByStyleCode, but can return codes of file-only
        ' descriptors, which have no type to instantiate.
        Dim match = discovered.FirstOrDefault(Function(t) t.Code.Equals(trimmedCode, StringComparison.OrdinalIgnoreCase) OrElse
                                                             t.Code.Replace("_", "").Equals(trimmedCode.Replace("_", ""), StringComparison.OrdinalIgnoreCase))
        If match IsNot Nothing Then Return match.Code

        Return GetDefaultTemplateCode(docType)
    End Function

    Public Shared Function NormalizeDocType(docType As String) As String
        ' A null or blank type maps to "TAX_INVOICE", which later selects the "Sls" prefix.
        If String.IsNullOrWhiteSpace(docType) Then Return "TAX_INVOICE"
        ' For example, " tax invoice " becomes "TAX_INVOICE". Only spaces become underscores, and
        ' other characters are kept.
        Return docType.Trim().ToUpper().Replace(" ", "_")
    End Function
End Class
