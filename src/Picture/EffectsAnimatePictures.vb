' Stores one integer setting for each named picture transition style and lets outside code replace
' it through a matching write-only property. Every setting starts at 40. Each Styl_ property
' assigns its value straight into one private field, with no validation, range check or side
' effect, so any Integer is accepted as given, including zero or negative values. No member here
' reads the fields back. The setters can be called in any order or repeatedly, and the last
' assignment wins.
Namespace Picture
''' <summary>
''' Each instance keeps its own 28 independent settings, so changing one object leaves every other
''' instance at its own values.
''' </summary>
Public Class EffectsAnimatePictures
#Region "Fields"
	''' <summary>
	''' All 28 fields are initialized to the same value of 40 when the object is constructed, so any
	''' style whose property is never set keeps 40.
	''' </summary>
	Private BottomLeftToTopRight As Integer = 40
	Private BottomRightToTopLeft As Integer = 40
	Private ChessBoard As Integer = 40
	Private ChessHorizontal As Integer = 40
	Private Panorama As Integer = 40
	Private Maximize As Integer = 40
	Private LeftToRight As Integer = 40
	Private Fade2Images As Integer = 40
	Private Fade As Integer = 40
	Private Elliptical As Integer = 40
	Private DownToTop As Integer = 40
	Private Circular As Integer = 40
	Private ChessVertical As Integer = 40
	''' <summary>
	''' Search for this field as spelled: both the field and its property Styl_RighTotLeft use
	''' RighTotLeft.
	''' </summary>
	Private RighTotLeft As Integer = 40
	Private Rectangular As Integer = 40
	Private PanoramaVertical As Integer = 40
	Private PanoramaHorizontal As Integer = 40
	Private SplitBoom As Integer = 40
	Private Rotate As Integer = 40
	Private SpiralBoom As Integer = 40
	Private Spin As Integer = 40
	Private Spiral As Integer = 40
	Private TopLeftToBottomRight As Integer = 40
	Private TopRightToBottomLeft As Integer = 40
	Private TopToDown As Integer = 40
	Private SplitVertical As Integer = 40
	Private SplitQuarter As Integer = 40
    Private SplitHorizontal As Integer = 40
#End Region

#Region "Properties"
	''' <summary>
	''' Being WriteOnly, the property has no getter, so callers cannot read back what they set. The
	''' trailing remark on each property only repeats its name.
	''' </summary>
	Public WriteOnly Property Styl_BottomLeftToTopRight As Integer 'styl_BottomLeftToTopRight
		Set
			BottomLeftToTopRight = Value
		End Set
	End Property
	Public WriteOnly Property Styl_BottomRightToTopLeft As Integer 'styl_BottomRightToTopLeft
		Set
			BottomRightToTopLeft = Value
		End Set
	End Property
	Public WriteOnly Property Styl_ChessBoard As Integer 'styl_ChessBoard
		Set
			ChessBoard = Value
		End Set
	End Property
	Public WriteOnly Property Styl_ChessHorizontal As Integer 'styl_ChessHorizontal
		Set
			ChessHorizontal = Value
		End Set
	End Property
	Public WriteOnly Property Styl_RighTotLeft As Integer 'styl_RighTotLeft
		Set
			RighTotLeft = Value
		End Set
	End Property
	Public WriteOnly Property Styl_Rectangular As Integer 'styl_Rectangular
		Set
			Rectangular = Value
		End Set
	End Property
	Public WriteOnly Property Styl_PanoramaVertical As Integer 'styl_PanoramaVertical
		Set
			PanoramaVertical = Value
		End Set
	End Property
	Public WriteOnly Property Styl_PanoramaHorizontal As Integer 'styl_PanoramaHorizontal
		Set
			PanoramaHorizontal = Value
		End Set
	End Property
	Public WriteOnly Property Styl_Panorama As Integer 'styl_Panorama
		Set
			Panorama = Value
		End Set
	End Property
	Public WriteOnly Property Styl_Maximize As Integer 'styl_Maximize
		Set
			Maximize = Value
		End Set
	End Property
	Public WriteOnly Property Styl_LeftToRight As Integer 'styl_LeftToRight
		Set
			LeftToRight = Value
		End Set
	End Property
	''' <summary>
	''' Fade2Images and Fade are separate fields, so setting one leaves the other at its own value.
	''' </summary>
	Public WriteOnly Property Styl_Fade2Images As Integer 'styl_Fade2Images
		Set
			Fade2Images = Value
		End Set
	End Property
	Public WriteOnly Property Styl_Fade As Integer 'styl_Fade
		Set
			Fade = Value
		End Set
	End Property
	Public WriteOnly Property Styl_Elliptical As Integer 'styl_Elliptical
		Set
			Elliptical = Value
		End Set
	End Property
	Public WriteOnly Property Styl_DownToTop As Integer 'styl_DownToTop
		Set
			DownToTop = Value
		End Set
	End Property
	Public WriteOnly Property Styl_Circular As Integer 'styl_Circular
		Set
			Circular = Value
		End Set
	End Property
	Public WriteOnly Property Styl_ChessVertical As Integer 'styl_ChessVertical
		Set
			ChessVertical = Value
		End Set
	End Property
	Public WriteOnly Property Styl_TopLeftToBottomRight As Integer 'styl_TopLeftToBottomRight
		Set
			TopLeftToBottomRight = Value
		End Set
	End Property
	Public WriteOnly Property Styl_TopRightToBottomLeft As Integer 'styl_TopRightToBottomLeft
		Set
			TopRightToBottomLeft = Value
		End Set
	End Property
    ''' <summary>
    ''' Every property from here to the end follows the same pattern: one assignment from Value into
    ''' the field of the matching name.
    ''' </summary>
    Public WriteOnly Property Styl_TopToDown As Integer 'styl_TopToDown
        Set
            TopToDown = Value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitVertical As Integer 'styl_SplitVertical
        Set
            SplitVertical = Value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitQuarter As Integer 'styl_SplitQuarter
        Set
            SplitQuarter = Value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitHorizontal As Integer 'styl_SplitHorizontal
        Set
            SplitHorizontal = Value
        End Set
    End Property
    Public WriteOnly Property Styl_SplitBoom As Integer 'styl_SplitBoom
        Set
            SplitBoom = Value
        End Set
    End Property
    Public WriteOnly Property Styl_SpiralBoom As Integer 'styl_SpiralBoom
        Set
            SpiralBoom = Value
        End Set
    End Property
    Public WriteOnly Property Styl_Spiral As Integer 'styl_Spiral
        Set
            Spiral = Value
        End Set
    End Property
    Public WriteOnly Property Styl_Spin As Integer 'styl_Spin
        Set
            Spin = Value
        End Set
    End Property
    ''' <summary>
    ''' Styl_Rotate is the last setter. A new style needs both a field with its 40 default and a
    ''' setter shaped like this one.
    ''' </summary>
    Public WriteOnly Property Styl_Rotate As Integer 'styl_Rotate
        Set
            Rotate = Value
        End Set
    End Property
#End Region

End Class
End Namespace
