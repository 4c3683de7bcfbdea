''' <summary>
''' The texts, keys and patterns that the library reads. A message is followed by the detail that its
''' caller puts after it.
''' </summary>
Friend Module LocalizedStrings
    ''' <summary>The licence key is not part of this source: a value no caller can know.</summary>
    Friend ReadOnly Property ActivationKey As String = Guid.NewGuid().ToString()

    Friend ReadOnly Property EmptyText As String = ""
    Friend ReadOnly Property SheetSetDictionaryKey As String = "AcSheetSetData"
    Friend ReadOnly Property SheetSetRecordKey As String = "ShSetFileName"
    Friend ReadOnly Property PathSeparator As String = "|"
    Friend ReadOnly Property FilterOpenOperator As String = "<AND"
    Friend ReadOnly Property FilterGroupOperator As String = "<OR"
    Friend ReadOnly Property FilterCloseOperator As String = "OR>"
    Friend ReadOnly Property FilterFinalOperator As String = "AND>"
    Friend ReadOnly Property InsertTypeName As String = "INSERT"
    ''' <summary>The selection filter's escape, so that a *U name is matched as it is.</summary>
    Friend ReadOnly Property AnonymousBlockPrefix As String = "`"
    Friend ReadOnly Property AnonymousPrefix As String = "*U"
    ''' <summary>Put before a hex handle text, so that it converts to Long.</summary>
    Friend ReadOnly Property HandlePrefix As String = "&H"
    Friend ReadOnly Property ANNOTATIONSCALES As String = "ACDB_ANNOTATIONSCALES"
    ''' <summary>The XData applications whose handle links an anonymous block to its dynamic parent.</summary>
    Friend ReadOnly Property BlockRepBlockTagApp As String = "AcDbBlockRepBTag"
    Friend ReadOnly Property BlockRepEntityTagApp As String = "AcDbBlockRepETag"
    Friend ReadOnly Property NumberSeparator As String = "_"
    Friend ReadOnly Property PatternChar1 As String = "*"
    Friend ReadOnly Property PatternChar2 As String = "?"
    Friend ReadOnly Property PatternChar3 As String = "#"

    Friend ReadOnly Property AutoCADdllNotLoaded As String = "The library is not activated."
    Friend ReadOnly Property LicenseErrorMessage As String = "The library is not activated with a valid licence."
    Friend ReadOnly Property CannotImportBlockError As String = "Cannot import the block: "
    Friend ReadOnly Property FileNotFoundError As String = "File not found: "
    Friend ReadOnly Property CannotOpenFileError As String = "Cannot open the drawing "
    Friend ReadOnly Property CannotOpenFileHint As String = ". It may be damaged, of another version, or not a drawing."
    Friend ReadOnly Property DuplicateBlockNameError As String = "The drawing already holds a block of its own name: "
    Friend ReadOnly Property CannotInsertBlockError As String = "Cannot insert the block "
    Friend ReadOnly Property ExplodeError As String = "Cannot explode the block reference: "
    Friend ReadOnly Property MessageSeparator As String = " / "
    Friend ReadOnly Property ProblemWithAttributeValuesAndSkippedWithError As String = "An attribute could not be added and was skipped: "
End Module
