' Stands in for Word, a host program that no machine here has: the Word enums that the library names.
' Values follow the members' order of use only; nothing depends on Word's own numbers.
Namespace Microsoft.Office.Interop.Word

    Public Enum WdUnits
        wdCharacter = 1
        wdWord = 2
        wdStory = 6
    End Enum

    Public Enum WdCollapseDirection
        wdCollapseEnd = 0
        wdCollapseStart = 1
    End Enum

    Public Enum WdColorIndex
        wdByAuthor = -1
        wdAuto = 0
        wdBlack = 1
        wdBlue = 2
        wdTurquoise = 3
        wdBrightGreen = 4
        wdPink = 5
        wdRed = 6
        wdYellow = 7
        wdWhite = 8
        wdDarkBlue = 9
        wdTeal = 10
        wdGreen = 11
        wdViolet = 12
        wdDarkRed = 13
        wdDarkYellow = 14
        wdGray50 = 15
        wdGray25 = 16
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
        wdColorBlack = 0
    End Enum

    Public Enum WdAnimation
        wdAnimationNone = 0
    End Enum

    Public Enum WdUnderline
        wdUnderlineNone = 0
        wdUnderlineSingle = 1
    End Enum

    Public Enum WdStoryType
        wdMainTextStory = 1
        wdEvenPagesHeaderStory = 6
        wdPrimaryHeaderStory = 7
        wdEvenPagesFooterStory = 8
        wdPrimaryFooterStory = 9
        wdFirstPageHeaderStory = 10
        wdFirstPageFooterStory = 11
    End Enum

    Public Enum WdSeekView
        wdSeekMainDocument = 0
        wdSeekPrimaryHeader = 1
        wdSeekFirstPageHeader = 2
        wdSeekEvenPagesHeader = 3
        wdSeekPrimaryFooter = 4
        wdSeekFirstPageFooter = 5
        wdSeekEvenPagesFooter = 6
    End Enum

    Public Enum WdViewType
        wdNormalView = 1
        wdPrintView = 3
    End Enum

    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldSet = 6
        wdFieldDocVariable = 64
        wdFieldAddin = 81
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocument = 0
        wdFormatTemplate = 1
        wdFormatDocumentDefault = 16
    End Enum

    Public Enum WdInformation
        wdWithInTable = 12
    End Enum

    Public Enum WdReplace
        wdReplaceNone = 0
        wdReplaceOne = 1
        wdReplaceAll = 2
    End Enum

    Public Enum WdFindWrap
        wdFindStop = 0
        wdFindContinue = 1
    End Enum

End Namespace
