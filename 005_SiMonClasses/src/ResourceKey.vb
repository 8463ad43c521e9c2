Imports System.ComponentModel

''' <summary>
''' Lists twenty-three keys, numbered implicitly from 0 in declaration order and each carrying a
''' Description attribute, so Primary is 0 and the default value, and SiMon_Logo_Main is 22.
''' </summary>
Public Enum ResourceKey
    ''' <summary>
    ''' Each description equals its member name as a separate string, so keep the two in step when
    ''' renaming.
    ''' </summary>
    <Description("Primary")> Primary
    <Description("Primary2")> Primary2
    <Description("Primary3")> Primary3
    <Description("Text_Main")> Text_Main
    <Description("Element_NonInteraction")> Element_NonInteraction
    <Description("Element_Interaction")> Element_Interaction
    <Description("Element_Interaction_Off")> Element_Interaction_Off
    <Description("Background_Main")> Background_Main
    <Description("Background_Secondary")> Background_Secondary
    <Description("Background_Tertiary")> Background_Tertiary
    <Description("Background_Expanded")> Background_Expanded
    <Description("Background_Flyout")> Background_Flyout
    <Description("Background_Toast")> Background_Toast
    ''' <summary>
    ''' Background_Expanded_Off is 13, not next to Background_Expanded at 10, because values follow
    ''' declaration order rather than naming groups.
    ''' </summary>
    <Description("Background_Expanded_Off")> Background_Expanded_Off
    <Description("Background_AlmostTransparent")> Background_AlmostTransparent
    <Description("Text_Contrast")> Text_Contrast
    <Description("Text_Contrast_Off")> Text_Contrast_Off
    <Description("Text_Unselected")> Text_Unselected
    ''' <summary>
    ''' The logo keys, 18 to 22, start with xNet or SiMon prefixes, unlike the generic role names
    ''' above them.
    ''' </summary>
    <Description("xNet_Logo_ForegroundColor")> xNet_Logo_ForegroundColor
    <Description("xNet_Logo_BackgroundColor")> xNet_Logo_BackgroundColor
    <Description("xNet_Logo_HighlightColor")> xNet_Logo_HighlightColor
    <Description("SiMon_Logo_HighlightColor")> SiMon_Logo_HighlightColor
    <Description("SiMon_Logo_Main")> SiMon_Logo_Main

End Enum
