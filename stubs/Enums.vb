' Stands in for Word, a host program that no machine here has: the Word enums that the library names.
' The values are Word's own numbers: the library stores and compares them (highlight colours).
Namespace Microsoft.Office.Interop.Word

    ''' <summary>
    ''' Only a few of Word's members are here; others that Word has, such as wdParagraph, are absent
    ''' here and do not compile.
    ''' </summary>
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
        wdYellow = 7
        wdGreen = 11
        wdUndefined = 9999999
    End Enum

    Public Enum WdColor
        wdColorAutomatic = -16777216
    End Enum

    Public Enum WdAnimation
        wdAnimationNone = 0
    End Enum

    Public Enum WdUnderline
        wdUnderlineNone = 0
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
        wdReplaceAll = 2
    End Enum

    Public Enum WdFindWrap
        wdFindContinue = 1
    End Enum

End Namespace
