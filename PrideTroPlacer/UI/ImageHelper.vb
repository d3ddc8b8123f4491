Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Media

Namespace UI


    ''' <summary>
    ''' These are bit flags for image-list drawing; combine them with Or, e.g. ILD_TRANSPARENT Or
    ''' ILD_SCALE gives &amp;H2001. ILD_NORMAL is zero and sets no bit, so HasFlag(ILD_NORMAL) is
    ''' true for every value. Test for it by comparing with zero instead.
    ''' </summary>
    <Flags()>
    Public Enum ImageListDrawItemConstants As Integer
        ''' <summary>
        ''' Draws the image using the blend color specified in the rgbFg member 
        ''' of the IMAGELISTDRAWPARAMS structure.
        ''' 
        ''' </summary>
        ''' <remarks></remarks>
        ILD_BLEND25 = &H2

        ''' <summary>
        ''' Draws the mask.
        ''' Windows NT and later: Version 4.71 and later:
        ''' This value is not supported.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_MASK = &H10

        ''' <summary>
        ''' Draws the image normally.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_NORMAL = &H0

        ''' <summary>
        ''' Draws the image transparently using the mask.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_TRANSPARENT = &H1

        ''' <summary>
        ''' Draws the image, blending 25 percent with the system highlight color.
        ''' If the image list does not contain a mask, this flag is ignored.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_SELECTED = &H4

        'Windows NT and later: Version 4.71 and later:
        'Windows 95 and later: Not supported.

        ILD_IMAGE = &H20

        ILD_ROP = &H40

        ''' <summary>
        ''' Version 4.70 or later. Windows NT non-unicode: Not supported.
        ''' 
        ''' Windows 95: Not supported.
        ''' 
        ''' Draws the image using the method specified by the fStyle member of the 
        ''' IMAGELISTDRAWPARAMS structure. The image list must be 32 bits per pixel or larger 
        ''' to use this value. The mask color must be set to the CLR_NONE default value for 
        ''' this to work correctly. Note: You do not need to create a 32-bit image list to 
        ''' make use of ILD_ALPHA; just setting ILS_ALPHA in IMAGELISTDRAWPARAMS.fStyle 
        ''' will result in alpha-blending provided the source image has a valid alpha 
        ''' channel. Source images with non-premultiplied alpha need to set ILS_SATURATE 
        ''' as well.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_PRESERVEALPHA = &H1000

        ''' <summary>
        ''' Version 4.70 or later. Windows NT non-unicode: Not supported. 
        ''' Windows 95: Not supported.
        ''' Scales the image to cx by cy pixels as set in the IMAGELISTDRAWPARAMS structure.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_SCALE = &H2000

        ''' <summary>
        ''' Version 4.70 or later. Windows NT non-unicode: Not supported.
        ''' 
        ''' Windows 95: Not supported.
        ''' If the source image needs to be scaled, the value stored in the image list is 
        ''' expressed in terms of this DPI. If the destination DPI is different, the image 
        ''' is scaled to the target DPI. Use this flag if the source DPI relies on the global 
        ''' system DPI setting.Use ILD_DPISCALE and do not specify ILD_SCALE for the image lists 
        ''' that change depending on the DPI that other applications run at. For example, 
        ''' the shell image lists use this flag.
        ''' </summary>
        ''' <remarks></remarks>
        ILD_DPISCALE = &H4000
    End Enum

    ''' <summary>
    ''' These draw-state flags are kept apart from ImageListDrawItemConstants because the low bits
    ''' overlap. ILS_GLOW and ILD_TRANSPARENT are both 1, so a value from one enum must not be
    ''' passed where the other is expected.
    ''' </summary>
    <Flags()> _
    Public Enum ImageListDrawStateConstants As Integer
        ''' <summary>
        ''' Uses the image without any effect.
        ''' </summary>
        ''' <remarks></remarks>
        ILS_NORMAL = (&H0)
        ''' <summary>
        ''' Adds a glow effect to the icon, which causes the icon to appear to glow with a given color around the edges. (Does not work on 32-bit icons, or on 8-bit icons that contain an alpha channel.)
        ''' </summary>
        ''' <remarks></remarks>
        ILS_GLOW = (&H1)
        'ILS_GLOW: uses the m_crEffect member as the glow color
        ''' <summary>
        ''' Adds a drop shadow effect to the icon. (Does not work on 32-bit icons, or on 8-bit icons that contain an alpha channel.).
        ''' </summary>
        ''' <remarks></remarks>
        ILS_SHADOW = (&H2)
        'ILS_SHADOW: uses the m_crEffect member as the color of the drop shadow
        ''' <summary>
        ''' Saturates the icon by increasing each color component of the RGB triplet for each pixel in the icon. (Only works when the image list contains 16 bkgd.)
        ''' </summary>
        ''' <remarks></remarks>
        ILS_SATURATE = (&H4)
        ' saturate the image by adding (or substracting) "a" value to each pixel blue,
        ' green or red component, if alpha is negative, saturation is actually desaturation
        ''' <summary>
        ''' Alpha-blends the icon. Alpha-blending controls the transparency level of an icon, according to the value of its alpha channel. (Does not work on 32-bit icons, or on 8-bit icons that contain an alpha channel.)
        ''' </summary>
        ''' <remarks></remarks>
        ILS_ALPHA = (&H8)
        ' alpha blend, uses the m_bAlpha member as
        ' the alhpa value, 0 transparent - 255 opaque.
    End Enum

    ''' <summary>
    ''' The values mix decimal and hex: 32768 is &amp;H8000 and 65536 is &amp;H10000. Each is a
    ''' single bit, so they can be combined, e.g. ShellIconStateOpen Or ShellIconStateLinkOverlay is
    ''' &amp;H8002. ShellIconAddOverlays is 32, the same number as ILD_IMAGE, so a value only has
    ''' meaning within its own enum.
    ''' </summary>
    <Flags()>
    Public Enum ShellIconStateConstants As Integer
        ''' <summary>
        ''' Normal icon
        ''' </summary>
        ''' <remarks></remarks>
        ShellIconStateNormal = &H0
        ''' <summary>
        ''' Version 6.0 and higher: Shortcut icon
        ''' </summary>
        ''' <remarks></remarks>
        ShellIconStateLinkOverlay = 32768
        ''' <summary>
        ''' Version 6.0 and higher: Shows the icon selected (blended with the highlight color)
        ''' </summary>
        ''' <remarks></remarks>
        ShellIconStateSelected = 65536
        ''' <summary>
        ''' Version 4.71 and higher: Open folder icon
        ''' </summary>
        ''' <remarks></remarks>
        ShellIconStateOpen = &H2
        ''' <summary>
        ''' Shell icons are returned with references to their overlay icons by default. Specify ShellIconAddOverlays if you do not want overlays. When this value is used, the overlay icon index is not masked and the class does not return references to the overlay icons.
        ''' </summary>
        ''' <remarks>Available only on .NET 2.0/Vista and higher.</remarks>
        ShellIconAddOverlays = 32
    End Enum

    ''' <summary>
    ''' This is not a flags enum, so exactly one value applies. The numbers do not follow size
    ''' order. LargeIcons is 0, so an unassigned ImageListSize field or Nothing becomes LargeIcons,
    ''' not SmallIcons.
    ''' </summary>
    Public Enum ImageListSize As Integer
        ''' <summary>
        '''  The image list contains small icons (16 by 16).
        ''' </summary>
        ''' <remarks></remarks>
        SmallIcons = 1
        ''' <summary>
        ''' The image list contains large icons (32 by 32)*.
        ''' </summary>
        ''' <remarks>* Because the icons Windows XP displays in the View menu are 48 by 48, the shell requests icons that are larger than 32 by 32 from the system image list, then scales them down. This avoids the appearance of blurry icons on a Windows XP desktop set to the largest icon size.</remarks>
        LargeIcons = 0
        ''' <summary>
        ''' The image list contains large icons (48 by 48). Note: Use this value on Windows XP if the user turns on Active Desktop.
        ''' </summary>
        ExtraLargeIcons = 2
    End Enum

End Namespace
