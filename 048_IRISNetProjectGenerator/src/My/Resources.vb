' Exposes a fixed set of named, read-only Bitmap properties under My.Resources, and all of them
' get their image from the single private helper Blank. Blank reads one manifest resource from the
' assembly that defines this module and returns a standalone copy, so the resource stream is
' opened and closed on every property read. Nothing is cached or shared between calls, so two
' reads, of the same property or of different ones, give distinct Bitmap objects with identical
' pixels. Because the module is Friend and marked with HideModuleNameAttribute, code in the same
' assembly can write My.Resources.FADER without naming the module.
Imports System.Drawing

Namespace My.Resources

    ' My.Resources: the program's bitmaps, which are also written into every generated project.
    ' Each is a blank placeholder image (My/Resources/blank.bmp).
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Finds the resource by its exact, case-sensitive manifest name, so renaming the embedded
        ''' file or its logical name means changing this string as well.
        ''' </summary>
        Private Function Blank() As Bitmap
            ' GetManifestResourceStream returns Nothing instead of throwing when no resource has
            ' this name, so a mismatch only shows up on the next line, where building a Bitmap
            ' from Nothing raises an exception on every property read.
            Using stream As Global.System.IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("IRIS_Net_Project_Generator.blank.bmp")
                ' GDI+ needs a Bitmap's source stream to stay open for the Bitmap's whole life.
                ' The inner Bitmap is tied to the stream, but the outer copy constructor draws its
                ' pixels into new memory, so the returned object stays usable after Using disposes
                ' the stream. Returning from inside Using still runs that disposal before the
                ' caller gets the result.
                Return New Bitmap(New Bitmap(stream))
            End Using
        End Function

        ''' <summary>
        ''' Each getter here decodes the resource again and returns a new Bitmap, so the caller owns
        ''' what it receives. Every read costs a stream open plus a decode, so hold on to the result
        ''' when a property is read repeatedly.
        ''' </summary>
        Friend ReadOnly Property BTriStateButton() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' FADER, FADER_Master and FADER_blue have identical bodies, so code can tell them apart
        ''' only by which property it read, never by their pixels.
        ''' </summary>
        Friend ReadOnly Property FADER() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property FADER_Master() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property FADER_blue() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property LED_black_blue_o11() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property LED_black_green_o11() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property LED_dark_red_o11() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property LED_dark_yellow_o11() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property LED_green_red_o20() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property LED_red_green_o20() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property Meter() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' The sizes in these names are not applied anywhere, and every dimension comes from
        ''' blank.bmp alone. For example, PUSHBUTTON_Close_30x30 and PUSHBUTTON_green_110x30 return
        ''' bitmaps of equal width and height.
        ''' </summary>
        Friend ReadOnly Property PUSHBUTTON_Close_30x30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_deactivated_20x20() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_green_110x30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_green_20x20() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_green_26x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_green_55x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_red_110x30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_red_20x20() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_red_55x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_turquoise_110x30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_yellow_110x30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property PUSHBUTTON_zero2() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property SWITCHBUTTON_red_110x30() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property SWITCHBUTTON_red_55x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property SWITCHBUTTON_turquoise_55x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property SWITCHBUTTON_yellow_26x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property SWITCHBUTTON_yellow_55x16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' Visual Basic names are case-insensitive, so declaring another property that differs from
        ''' one of these lower-case names only in case, such as FAULT beside fault, is a
        ''' duplicate-member error.
        ''' </summary>
        Friend ReadOnly Property add_16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property applications_16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property delete_16() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property fault() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property group() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property id() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property loadstate() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' loadstate and loadstate2, like online and online2, return equal images, so swapping one
        ''' for the other changes nothing that can be seen.
        ''' </summary>
        Friend ReadOnly Property loadstate2() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property monitor() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property online() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property online2() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' The background properties go through the same Blank call. Replacing blank.bmp with a
        ''' differently sized image therefore resizes every one of them at once, together with all
        ''' the other properties.
        ''' </summary>
        Friend ReadOnly Property pgAmpSupervision1_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgAmpSupervision2_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgCANInterface_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgLevelMute_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgMasterDelay_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgMasterEQ_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgMasterGainTrim_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgMasterLevel_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgPanelGrey_40x222() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgPanelGrey_67x222() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgRCM24MemoryPanel_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgRCM26MemoryPanel_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgSystemPowerMute_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property pgSystemSupervision_bkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property power() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Friend ReadOnly Property temperature() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' There is no lookup table or name-based accessor, so a new image becomes reachable only
        ''' once a getter of this same shape is declared in this module.
        ''' </summary>
        Friend ReadOnly Property view_greybkgnd() As Bitmap
            Get
                Return Blank()
            End Get
        End Property
    End Module
End Namespace
