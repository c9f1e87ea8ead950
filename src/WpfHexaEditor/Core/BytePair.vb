' Declares COM-visible enumerations for hex editor settings: byte order, byte size, caret mode,
' data display form and state, preloading, offset panel layout, character table source and byte
' spacer appearance. Each is a plain value set with no behaviour of its own.
Imports System.Runtime.InteropServices

Namespace WpfHexaEditor.Core
<ComVisible(True)>
Public enum ByteOrderType
    LoHi = 0
    HiLo = 1
End enum    
<ComVisible(True)>
Public enum ByteSizeType
    Bit8 = 0
    Bit16 = 1
    Bit32 = 2
End enum
<ComVisible(True)>
Public enum CaretMode
    Insert = 0
    Overwrite = 1
End enum
<ComVisible(True)>
Public enum DataVisualType
    Hexadecimal = 0
    [Decimal] = 1
    Binary = 2
End enum
<ComVisible(True)>
Public enum DataVisualState
    [Default] = 0
    Origin = 1
    Changes = 2
    ChangesPercent = 3
End enum
<ComVisible(True)>
Public enum PreloadByteInEditor
    None = 0
    MaxVisibleLine = 1
    MaxVisibleLineExtended = 2
    MaxScreenVisibleLine = 3
    MaxScreenVisibleLineAtDataLoad = 4
End enum
<ComVisible(True)>
Public enum OffSetPanelFixedWidth
    Dynamic = 0
    Fixed = 1
End Enum
<ComVisible(True)>
Public enum OffSetPanelType
    OffsetOnly = 0
    LineOnly = 1
    Both = 2
End Enum
<ComVisible(True)>
Public enum CharacterTableType
    Ascii = 0
    TblFile = 1
End Enum
<ComVisible(True)>
Public enum ByteSpacerVisual
    Empty = 0
    Line = 1
    Dash = 2
End enum
''' <summary>
''' Values equal the byte count per group; because of the Flags attribute, TwoByte Or FourByte
''' yields 6, the same value as SixByte.
''' </summary>
<ComVisible(True), Flags()>
Public enum ByteSpacerGroup
    TwoByte = 2
    FourByte = 4
    SixByte = 6
    EightByte = 8
End enum
<ComVisible(True)>
Public enum ByteSpacerPosition
    HexBytePanel = 0
    StringBytePanel = 1
    Both = 2
    [Nothing] = 3
End enum
<ComVisible(True)>
Public enum ByteSpacerWidth
    ''' <summary>
    ''' Members carry explicit widths rising from 1 to 12 rather than sequential indexes.
    ''' </summary>
    VerySmall = 1
    Small = 3
    Normal = 6
    Large = 9
    VeryLarge = 12
End enum
End Namespace
