' Sets up the WPF application at startup. It installs handlers that log unhandled exceptions to
' files, aligns the DBHelper connection settings with the registry, and applies the saved font
' size and theme color to application resources before starting a background cache load. Order
' matters: DBHelper must hold server, database and company values before DataCache.InitializeCache
' runs on its worker thread. FontScaleHelper.Initialize must also register its Loaded handler
' before the font size sets the scale factor. The font and theme methods are public and shared, so
' they can run again later and push values into open windows without a restart.
Imports System.Windows

Partial Public Class Application

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs)
        ' Catch UI Thread Exceptions (like DataGrid Binding errors usually thrown on UI thread)
        AddHandler Application.Current.DispatcherUnhandledException, AddressOf Application_DispatcherUnhandledException
        
        ' Catch Background Thread Exceptions
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException

        ' Runs first so DBHelper's server, user, password, port and company are loaded before the
        ' lines below override the company and database.
        EnsureDatabaseRegistrySettings()
        ' Registers the class-wide Loaded handler before any font size is applied, so windows
        ' opened afterwards are scaled with the factor that ApplyFontSizeFromRegistry sets.
        FontScaleHelper.Initialize()
        ApplyFontSizeFromRegistry()
        ApplyThemeColorFromRegistry()

        ' Initialize Global Current Company for DBHelper
        Dim companyName = RegistryHelper.GetCompany()
        If Not String.IsNullOrWhiteSpace(companyName) Then
            ' Replaces the company set by EnsureDatabaseRegistrySettings with a trimmed,
            ' upper-cased copy; for example " shop " becomes "SHOP".
            GarsaVia.DBHelper.CurrentCompany = companyName.Trim().ToUpper()
        End If

        ' Initialize default database from registry (DbName or Company)
        Dim dbName = RegistryHelper.GetDbName()
        If Not String.IsNullOrWhiteSpace(dbName) Then
            ' Uses the same precedence as EnsureDatabaseRegistrySettings (saved name, then
            ' company), but trimmed and lower-cased. When both are blank, the fallback name set
            ' there is kept. The cache load started below therefore sees the final DBHelper
            ' values.
            GarsaVia.DBHelper.DefaultDatabase = dbName.Trim().ToLowerInvariant()
        ElseIf Not String.IsNullOrWhiteSpace(companyName) Then
            GarsaVia.DBHelper.DefaultDatabase = companyName.Trim().ToLowerInvariant()
        End If

        ' Initialize DataCache in background
        System.Threading.Tasks.Task.Run(Sub() DataCache.InitializeCache())
    End Sub

    ''' <summary>
    ''' Runs for exceptions on any thread that nothing caught. The event cannot mark the exception
    ''' handled, so the process still ends afterwards.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(sender As Object, args As UnhandledExceptionEventArgs)
        Try
            ' ExceptionObject is typed Object and may not be an Exception, in which case nothing
            ' is written.
            Dim ex = TryCast(args.ExceptionObject, Exception)
            If ex IsNot Nothing Then
                ' The relative path puts the file in the process's current directory, and each
                ' fatal error replaces the previous one. The empty Catch keeps a logging failure
                ' from raising a second exception inside the handler.
                IO.File.WriteAllText("fatal_error.log", ex.ToString())
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Handles exceptions that reach the UI dispatcher. Because e.Handled is set at the end, the
    ''' application keeps running instead of shutting down.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        Try
            Dim msg As String = "Message: " & e.Exception.Message & vbCrLf &
                                "Source: " & e.Exception.Source & vbCrLf &
                                "StackTrace: " & vbCrLf & e.Exception.StackTrace
            
            If e.Exception.InnerException IsNot Nothing Then
                ' Only the first inner exception is added; deeper nested exceptions are left out
                ' of the message.
                msg &= vbCrLf & vbCrLf & "Inner Exception: " & e.Exception.InnerException.Message & vbCrLf & e.Exception.InnerException.StackTrace
            End If

            ' Write to file
            IO.File.WriteAllText("binding_error.log", msg)
            
            ' The log file is written before the modal dialog opens, so it exists while the box
            ' blocks. Each new error overwrites it.
            MessageBox.Show(msg, "Application Error (InvalidOperationException)", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
        End Try
        
        ' Sits outside the Try so the exception is marked handled even when the file write or the
        ' message box itself fails.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Makes the registry and DBHelper agree on connection settings. DatabaseSettingsWindow also
    ''' calls it after a save, so new values take effect without restarting.
    ''' </summary>
    Public Shared Sub EnsureDatabaseRegistrySettings()
        Try
            Dim savedHost = RegistryHelper.GetDbHost()
            Dim savedDbName = RegistryHelper.GetDbName()
            Dim company = RegistryHelper.GetCompany()

            ' Precedence is the saved database name as stored, else the company name lower-cased,
            ' else a fixed fallback name. For example, a blank name with company "Shop" gives
            ' "shop".
            Dim desiredDb = If(Not String.IsNullOrWhiteSpace(savedDbName), savedDbName, If(Not String.IsNullOrWhiteSpace(company), company.ToLower(), "galrevex"))

            ' Host mismatch: only case to override — migrates stale "localhost" to real server
            If String.IsNullOrWhiteSpace(savedHost) OrElse savedHost <> GarsaVia.DBHelper.DefaultServer Then
                ' Also applies to a host that DatabaseSettingsWindow just saved: if it is not
                ' DefaultServer, the next call replaces it, along with user, password and port, by
                ' the DBHelper defaults. When the host matches, the saved user, password and port
                ' stay.
                RegistryHelper.SaveDatabaseSettings(GarsaVia.DBHelper.DefaultServer, GarsaVia.DBHelper.DefaultUserId, GarsaVia.DBHelper.DefaultPassword, desiredDb, "3306")
            End If

            ' ALWAYS sync DBHelper properties from registry (registry is source of truth)
            GarsaVia.DBHelper.Server = RegistryHelper.GetDbHost()
            ' Values are read back from the registry after the possible rewrite above, so DBHelper
            ' matches whatever is now stored.
            GarsaVia.DBHelper.UserId = RegistryHelper.GetDbUser()
            GarsaVia.DBHelper.Password = RegistryHelper.GetDbPassword()
            ' desiredDb was computed before the rewrite, and the rewrite stores that same name, so
            ' both paths set the same database.
            GarsaVia.DBHelper.DefaultDatabase = desiredDb
            ' Also sync Company so BaseGridView and other legacy code pick up the correct database
            If Not String.IsNullOrWhiteSpace(company) Then
                ' Stored as read, without trimming or upper-casing. At startup,
                ' Application_Startup afterwards replaces it with the trimmed upper-case form.
                GarsaVia.DBHelper.CurrentCompany = company
            Else
                ' With no company, the database name stands in; for example "shop" gives "SHOP".
                GarsaVia.DBHelper.CurrentCompany = desiredDb.ToUpper()
            End If
            Dim portNum As Integer = 3306
            ' TryParse sets portNum to 0 on failure, hence the reset: a blank or non-numeric
            ' registry port becomes 3306.
            If Not Integer.TryParse(RegistryHelper.GetDbPort(), portNum) Then portNum = 3306
            GarsaVia.DBHelper.Port = portNum

        Catch ex As Exception
            ' Silently fail is safer than crashing app on startup
        End Try
    End Sub

    ''' <summary>
    ''' Apply font size from Windows Registry to the application resources
    ''' </summary>
    Public Shared Sub ApplyFontSizeFromRegistry()
        ' Used when no size is saved; SetApplicationFontSize clamps whatever arrives into 10 to
        ' 24.
        Dim baseFontSize As Double = 12 ' Default font size
        
        Dim savedFontSize As String = RegistryHelper.GetFontSize()
        If Not String.IsNullOrWhiteSpace(savedFontSize) Then
            ' If the text does not parse in the current culture, TryParse leaves baseFontSize at
            ' 0. SetApplicationFontSize then raises that to 10 rather than keeping 12.
            Double.TryParse(savedFontSize, baseFontSize)
        End If
        
        SetApplicationFontSize(baseFontSize)
    End Sub
    
    ''' <summary>
    ''' Set base font size and define proportional sizes usually used in the app
    ''' </summary>
    Public Shared Sub SetApplicationFontSize(baseFontSize As Double)
        ' Validate base font size
        If baseFontSize < 10 Then baseFontSize = 10
        ' For example, 30 becomes 24 and 8 becomes 10. Every derived size below therefore stays
        ' between 9.2 (10 × 11/12) and 36 (24 × 1.5).
        If baseFontSize > 24 Then baseFontSize = 24
        
        ' Update existing keys
        System.Windows.Application.Current.Resources("BaseFontSize") = baseFontSize
        System.Windows.Application.Current.Resources("GridFontSize") = baseFontSize
        System.Windows.Application.Current.Resources("SettingsBaseFontSize") = baseFontSize
        System.Windows.Application.Current.Resources("LabelFontSize") = baseFontSize

        ' Update additional specific keys requested
        Dim formLabelSize As Double = Math.Round(baseFontSize * 11.0 / 12, 1)
        ' Form labels are 11/12 of base, rounded to one decimal: base 14 gives 12.833, shown as
        ' 12.8.
        System.Windows.Application.Current.Resources("FormLabelFontSize") = formLabelSize
        System.Windows.Application.Current.Resources("SettingsLabelFontSize") = formLabelSize
        
        ' Calculated keys - proportional to base
        Dim totalFontSize As Double = Math.Round(baseFontSize * 13.0 / 12, 1)
        ' Total and sub-header sizes both use 13/12, computed into separate variables; base 14
        ' gives 15.1667, rounded to 15.2.
        System.Windows.Application.Current.Resources("TotalFontSize") = totalFontSize
        Dim subHeaderSize As Double = Math.Round(baseFontSize * 13.0 / 12, 1)
        System.Windows.Application.Current.Resources("SubHeaderFontSize") = subHeaderSize
        System.Windows.Application.Current.Resources("SidebarMenuFontSize") = subHeaderSize
        
        ' InfoFontSize - proportional to base (18/12 = 1.5x)
        Dim infoFontSize As Double = Math.Round(baseFontSize * 1.5, 1)
        ' Info text is 1.5 times base; base 14 gives 21.
        System.Windows.Application.Current.Resources("InfoFontSize") = infoFontSize
        
        ' HeaderFontSize - proportional to base
        Dim headerFontSize As Double = Math.Round(baseFontSize * 17.0 / 12, 1)
        ' Headers are 17/12 of base; base 14 gives 19.833, rounded to 19.8.
        System.Windows.Application.Current.Resources("HeaderFontSize") = headerFontSize

        ' DOM Proof: Manually update every active window's property value
        ' This bypasses potential Resource lookup failures
        For Each win As Window In System.Windows.Application.Current.Windows
            Try
                ' Setting the inherited TextElement.FontSize as a local value on each open window
                ' makes children that inherit the property follow the new base. A window that
                ' rejects it is skipped, so the rest still update.
                win.SetValue(System.Windows.Documents.TextElement.FontSizeProperty, baseFontSize)
            Catch ex As Exception
            End Try
        Next

        ' Sync FontScaleHelper scale factor (base 12) and re-scale all visible elements
        FontScaleHelper.CurrentScaleFactor = baseFontSize / 12.0
        ' The scale factor is relative to 12; base 14 gives about 1.167. ApplyToAllWindows
        ' rescales the stored original sizes in every open window, and windows loaded later pick
        ' up the factor through FontScaleHelper's Loaded handler.
        FontScaleHelper.ApplyToAllWindows()
    End Sub

    ''' <summary>
    ''' Apply theme color from Windows Registry to the application
    ''' </summary>
    Public Shared Sub ApplyThemeColorFromRegistry()
        Dim themeColor = RegistryHelper.GetThemeColor()
        ' Passes the raw registry value; blank values, values missing the leading # and
        ' unparseable values are all handled inside SetApplicationThemeColor.
        SetApplicationThemeColor(themeColor)
    End Sub

    ''' <summary>
    ''' Set the application theme color and derive all related theme colors
    ''' </summary>
    Public Shared Sub SetApplicationThemeColor(hexColor As String)
        ' An unparseable color throws in ConvertFromString before any resource is written, so this
        ' outer Try leaves the previous theme in place.
        Try
            If String.IsNullOrWhiteSpace(hexColor) Then
                hexColor = "#74A75D" ' Default green
            End If
            
            ' Ensure proper format
            If Not hexColor.StartsWith("#") Then
                ' Accepts values saved without the leading #; for example "808080" becomes
                ' "#808080".
                hexColor = "#" & hexColor
            End If
            
            ' Parse the primary color
            Dim primaryColor = CType(System.Windows.Media.ColorConverter.ConvertFromString(hexColor), System.Windows.Media.Color)
            Dim primaryBrush = New System.Windows.Media.SolidColorBrush(primaryColor)
            ' Frozen brushes are immutable, so one instance can be shared by the application, the
            ' merged dictionaries and each window below, and read from any thread.
            primaryBrush.Freeze()
            
            ' Update application resources - Primary theme color dependencies
            System.Windows.Application.Current.Resources("AccentColor") = primaryColor
            
            System.Windows.Application.Current.Resources("AccentBrush") = primaryBrush
            
            ' Update header-specific resources (primary theme color for all top headers)
            System.Windows.Application.Current.Resources("HeaderPurpleColor") = primaryColor
            System.Windows.Application.Current.Resources("HeaderPurpleBrush") = primaryBrush
            
            ' Calculate contrast foreground color for primary color
            Dim brightness = (0.299 * primaryColor.R + 0.587 * primaryColor.G + 0.114 * primaryColor.B)
            ' The weighted brightness runs from 0 to 255. Below 145 the text is white, otherwise
            ' black; for example #808080 gives 128, so white.
            Dim foregroundColor = If(brightness < 145, System.Windows.Media.Colors.White, System.Windows.Media.Colors.Black)
            Dim foregroundBrush = New System.Windows.Media.SolidColorBrush(foregroundColor)
            foregroundBrush.Freeze()
            
            System.Windows.Application.Current.Resources("AccentForegroundColor") = foregroundColor
            System.Windows.Application.Current.Resources("AccentForegroundBrush") = foregroundBrush
            
            ' Update header foreground resources (text over primary theme color)
            System.Windows.Application.Current.Resources("HeaderForegroundColor") = foregroundColor
            System.Windows.Application.Current.Resources("HeaderForegroundBrush") = foregroundBrush
            
            ' Derive and update all theme colors (derive method - each color with its own alpha percentage)
            
            ' LightAccent: AccentColor(highlight) 16% + White 84%
            Dim lightR As Byte = CByte(primaryColor.R * 0.16 + 255 * 0.84)
            ' Each channel blends toward 255 with weights summing to 1, so results stay within a
            ' byte. CByte rounds to nearest: R=128 gives 20.48+214.2=234.68, which becomes 235.
            Dim lightG As Byte = CByte(primaryColor.G * 0.16 + 255 * 0.84)
            Dim lightB As Byte = CByte(primaryColor.B * 0.16 + 255 * 0.84)
            Dim lightColor = System.Windows.Media.Color.FromRgb(lightR, lightG, lightB)
            Dim lightBrush = New System.Windows.Media.SolidColorBrush(lightColor)
            lightBrush.Freeze()
            System.Windows.Application.Current.Resources("LightAccentColor") = lightColor
            System.Windows.Application.Current.Resources("LightAccentBrush") = lightBrush
            
            ' AccentHoverBorder: AccentColor(highlight) 50% + White 50%
            Dim hoverR As Byte = CByte(primaryColor.R * 0.5 + 255 * 0.5)
            ' For R=128 this is 64+127.5=191.5, which CByte rounds half to even, giving 192.
            Dim hoverG As Byte = CByte(primaryColor.G * 0.5 + 255 * 0.5)
            Dim hoverB As Byte = CByte(primaryColor.B * 0.5 + 255 * 0.5)
            Dim hoverBorderColor = System.Windows.Media.Color.FromRgb(hoverR, hoverG, hoverB)
            Dim hoverBorderBrush = New System.Windows.Media.SolidColorBrush(hoverBorderColor)
            hoverBorderBrush.Freeze()
            System.Windows.Application.Current.Resources("AccentHoverBorderColor") = hoverBorderColor
            System.Windows.Application.Current.Resources("AccentHoverBorderBrush") = hoverBorderBrush
            
            ' GridSelection: AccentColor(highlight) 8% + White 92%
            Dim selectionR As Byte = CByte(primaryColor.R * 0.08 + 255 * 0.92)
            ' For R=128 this is 10.24+234.6=244.84, which becomes 245.
            Dim selectionG As Byte = CByte(primaryColor.G * 0.08 + 255 * 0.92)
            Dim selectionB As Byte = CByte(primaryColor.B * 0.08 + 255 * 0.92)
            Dim selectionColor = System.Windows.Media.Color.FromRgb(selectionR, selectionG, selectionB)
            Dim selectionBrush = New System.Windows.Media.SolidColorBrush(selectionColor)
            selectionBrush.Freeze()
            System.Windows.Application.Current.Resources("GridSelectionColor") = selectionColor
            System.Windows.Application.Current.Resources("GridSelectionBrush") = selectionBrush
            
            ' GridMouseOver: AccentColor(highlight) 4% + White 96%
            Dim mouseOverR As Byte = CByte(primaryColor.R * 0.04 + 255 * 0.96)
            ' For R=128 this is 5.12+244.8=249.92, which becomes 250, barely off white.
            Dim mouseOverG As Byte = CByte(primaryColor.G * 0.04 + 255 * 0.96)
            Dim mouseOverB As Byte = CByte(primaryColor.B * 0.04 + 255 * 0.96)
            Dim mouseOverColor = System.Windows.Media.Color.FromRgb(mouseOverR, mouseOverG, mouseOverB)
            Dim mouseOverBrush = New System.Windows.Media.SolidColorBrush(mouseOverColor)
            mouseOverBrush.Freeze()
            System.Windows.Application.Current.Resources("GridMouseOverColor") = mouseOverColor
            System.Windows.Application.Current.Resources("GridMouseOverBrush") = mouseOverBrush
            
            ' GridHeaderForeGround: Fixed dark color (#323130)
            Dim gridHeaderColor = System.Windows.Media.Color.FromRgb(50, 49, 48)
            Dim gridHeaderBrush = New System.Windows.Media.SolidColorBrush(gridHeaderColor)
            gridHeaderBrush.Freeze()
            ' The same fixed brush fills both grid foreground keys, whatever the theme color is.
            System.Windows.Application.Current.Resources("GridHeaderForeGround") = gridHeaderBrush
            System.Windows.Application.Current.Resources("GridSelectionrForeGround") = gridHeaderBrush
            System.Windows.Application.Current.Resources("GridSelectionForegroundColor") = gridHeaderColor

            ' Derived menu selection colors
            ' MenuSelection (background): AccentColor(highlight) 16% + White 84%
            ' MenuSelectionForeground: AccentColor(highlight) 60% + Black 40% (darkened version)
            Dim menuFgR As Byte = CByte(primaryColor.R * 0.6)
            ' Darkens by scaling each channel to 60%; R=128 gives 76.8, which becomes 77. Black
            ' input stays black.
            Dim menuFgG As Byte = CByte(primaryColor.G * 0.6)
            Dim menuFgB As Byte = CByte(primaryColor.B * 0.6)
            Dim menuSelectionForegroundColor = System.Windows.Media.Color.FromRgb(menuFgR, menuFgG, menuFgB)
            Dim menuSelectionForegroundBrush = New System.Windows.Media.SolidColorBrush(menuSelectionForegroundColor)
            menuSelectionForegroundBrush.Freeze()
            ' Set background = LightAccent (already calculated above)
            System.Windows.Application.Current.Resources("MenuSelectionColor") = lightColor
            System.Windows.Application.Current.Resources("MenuSelectionBackgroundBrush") = lightBrush
            ' Set foreground = AccentColor(highlight) 60% + Black 40%
            System.Windows.Application.Current.Resources("MenuSelectionForegroundColor") = menuSelectionForegroundColor
            System.Windows.Application.Current.Resources("MenuSelectionForegroundBrush") = menuSelectionForegroundBrush

            ' FORCE UPDATE: Merged Dictionaries (Handle cases where resources are shadowed in merged files)
            For Each dict As ResourceDictionary In System.Windows.Application.Current.Resources.MergedDictionaries
                ' Each merged dictionary gets its own Try, so one that refuses an assignment does
                ' not stop the rest. Only the top level of MergedDictionaries is visited, not
                ' dictionaries nested inside them.
                Try
                    dict("AccentColor") = primaryColor
                    dict("AccentBrush") = primaryBrush
                    dict("HeaderPurpleColor") = primaryColor
                    dict("HeaderPurpleBrush") = primaryBrush
                    dict("AccentForegroundColor") = foregroundColor
                    dict("AccentForegroundBrush") = foregroundBrush
                    dict("HeaderForegroundColor") = foregroundColor
                    dict("HeaderForegroundBrush") = foregroundBrush
                    dict("LightAccentColor") = lightColor
                    dict("LightAccentBrush") = lightBrush
                    dict("AccentHoverBorderColor") = hoverBorderColor
                    dict("AccentHoverBorderBrush") = hoverBorderBrush
                    dict("GridSelectionColor") = selectionColor
                    dict("GridSelectionBrush") = selectionBrush
                    dict("GridMouseOverColor") = mouseOverColor
                    dict("GridMouseOverBrush") = mouseOverBrush
                    dict("GridHeaderForeGround") = gridHeaderBrush
                    dict("GridSelectionrForeGround") = gridHeaderBrush
                    dict("GridSelectionForegroundColor") = gridHeaderColor
                    dict("MenuSelectionColor") = lightColor
                    dict("MenuSelectionBackgroundBrush") = lightBrush
                    dict("MenuSelectionForegroundColor") = menuSelectionForegroundColor
                    dict("MenuSelectionForegroundBrush") = menuSelectionForegroundBrush
                Catch ex As Exception
                End Try
            Next
            
            ' DOM Proof Explicit Update: Also set on every open window to bypass resource lookup caching/shadowing
            For Each win As Window In System.Windows.Application.Current.Windows
                ' Entries in a window's own Resources win over application resources for lookups
                ' inside that window. The grid keys are not copied here, so windows resolve them
                ' from the application level. Windows opened later get no local copies and read
                ' the application values.
                Try
                    ' Use local resources property instead of SetResourceReference to avoid PresentationOptions crash
                    win.Resources("AccentColor") = primaryColor
                    win.Resources("AccentBrush") = primaryBrush
                    win.Resources("HeaderPurpleColor") = primaryColor
                    win.Resources("HeaderPurpleBrush") = primaryBrush
                    win.Resources("AccentForegroundColor") = foregroundColor
                    win.Resources("AccentForegroundBrush") = foregroundBrush
                    win.Resources("HeaderForegroundColor") = foregroundColor
                    win.Resources("HeaderForegroundBrush") = foregroundBrush
                    win.Resources("LightAccentColor") = lightColor
                    win.Resources("LightAccentBrush") = lightBrush
                    win.Resources("AccentHoverBorderColor") = hoverBorderColor
                    win.Resources("AccentHoverBorderBrush") = hoverBorderBrush
                    
                    win.Resources("MenuSelectionColor") = lightColor
                    win.Resources("MenuSelectionBackgroundBrush") = lightBrush
                    win.Resources("MenuSelectionForegroundColor") = menuSelectionForegroundColor
                    win.Resources("MenuSelectionForegroundBrush") = menuSelectionForegroundBrush
                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
        End Try
    End Sub
End Class
