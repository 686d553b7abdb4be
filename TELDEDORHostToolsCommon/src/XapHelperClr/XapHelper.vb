Namespace TELDEDOR.HostTools.Common.XapHelperClr

    ''' <summary>
    ''' Tells what kind of chip a chip id (its chip version) stands for: its type, whether its radio
    ''' is driven through QHCI commands and whether it has several processors. ChipTypes are listed
    ''' oldest first, so tools compare them with &gt;=.
    ''' </summary>
    Public Class XapHelper

        Public Enum ChipTypes
            UnknownChip = 0
            Bc3 = 0
            BC02 = 1
            Bc4RomMm = 2
            Bc5 = 3
            Bc6 = 4
            Bc7 = 5
            CT_BC7P17 = 6
            CT_CSRA64105_BIT5 = 7
            CT_CSRA64105_BIT6 = 8
            Bc8 = 9
            CHIP_TYPE_HYDRA = 10
            ChipFehrahalt = 11
            ChipAmber = 12
            CHIP_TYPE_AURA2 = 20
            ChipCrescendo = 21
            ChipAuraStore = 22
            ChipAuraStoreEco = 23
            ChipAuraStp = 24
            ChipAuraStpUpd = 25
            ChipMorph = 26
            ChipAries = 27
            ChipAriesAr6 = 30
            ChipAriesAr6ClEco = 31
            ChipAriesAr6ThinTune = 32
            ChipCorvette = 35
            ChipAtlas = 38
        End Enum

        ''' <summary>Chip versions: the 16-bit id a chip reports (the high half of a 32-bit id).</summary>
        Public Enum ChipVersions As UShort
            Unknown = 0
            BC02 = &H2
            Bc3 = &H3
            Bc4RomMm = &H4
            Bc5 = &H5
            Bc6 = &H6
            Bc7 = &H7
            BC7P17 = &H17
            CSRA64105Bit5 = &H25
            CSRA64105Bit6 = &H26
            Bc8 = &H8
            Hydra = &H100
            Fehrahalt = &H110
            Amber = &H120
            Aura2 = &H200
            Crescendo = &H210
            AuraStore = &H220
            AuraStoreEco = &H221
            AuraStp = &H222
            AuraStpUpd = &H223
            Morph = &H230
            Aries = &H240
            AriesAr6 = &H300
            AriesAr6ClEco = &H301
            AriesAr6ThinTune = &H302
            Corvette = &H310
            Atlas = &H380
        End Enum

        Private mChipType As ChipTypes = ChipTypes.UnknownChip
        Private mUsesQHci As Boolean
        Private mIsMulti As Boolean

        Public Sub New(aVersion As ChipVersions)
            Dim name = [Enum].GetName(GetType(ChipVersions), aVersion)
            If name Is Nothing OrElse aVersion = ChipVersions.Unknown Then Return
            Select Case aVersion
                Case ChipVersions.BC7P17 : mChipType = ChipTypes.CT_BC7P17
                Case ChipVersions.CSRA64105Bit5 : mChipType = ChipTypes.CT_CSRA64105_BIT5
                Case ChipVersions.CSRA64105Bit6 : mChipType = ChipTypes.CT_CSRA64105_BIT6
                Case ChipVersions.Hydra : mChipType = ChipTypes.CHIP_TYPE_HYDRA
                Case ChipVersions.Aura2 : mChipType = ChipTypes.CHIP_TYPE_AURA2
                Case Else : mChipType = CType([Enum].Parse(GetType(ChipTypes), If(aVersion >= ChipVersions.Hydra, "Chip" & name, name)), ChipTypes)
            End Select
            ' Hydra and later chips have several processors; the Aura2 generation and later run
            ' their radio tests through QHCI.
            mIsMulti = aVersion >= ChipVersions.Hydra
            mUsesQHci = mChipType >= ChipTypes.CHIP_TYPE_AURA2
        End Sub

        ''' <summary>A 32-bit chip id: its high half is the chip version, or the low half when that is 0.</summary>
        Public Sub New(aChipId As UInteger)
            Me.New(aChipId And &HFFFFUI, aChipId >> 16)
        End Sub

        Public Sub New(aLow As Long, aHigh As Long)
            Me.New(CType(CUShort(If(aHigh <> 0, aHigh, aLow) And &HFFFF), ChipVersions))
        End Sub

        ''' <summary>A helper handle from a transport stream carries the chip version in its value.</summary>
        Public Sub New(aHelper As IntPtr)
            Me.New(CType(CUShort(aHelper.ToInt64() And &HFFFF), ChipVersions))
        End Sub

        Public ReadOnly Property ChipType As ChipTypes
            Get
                Return mChipType
            End Get
        End Property

        Public ReadOnly Property UsesQHci As Boolean
            Get
                Return mUsesQHci
            End Get
        End Property

        Public ReadOnly Property IsMulti As Boolean
            Get
                Return mIsMulti
            End Get
        End Property

    End Class

End Namespace
