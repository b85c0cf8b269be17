''' <summary>
''' One row in the analysis spreadsheet.  Represents a single Recipe or UnitProcedure
''' line of a seq=1 deferred parameter chain, correlated with the result of the
''' preceding step's seq=2 execution line, and the result of the operation's seq=3
''' execution line.
''' 
''' Four column groups:
'''   Group 1 – Recipe "(($ State))" Parameter line
'''   Group 2 – UnitProcedure "State" Parameter line
'''   Group 3 – Preceding Step's "Execution" Parameter line
'''   Group 4 – Operation's Execution Parameter line
''' </summary>
Public Class FhxParameterAnalysisRow

    ' ---- Procedure (Recipe header) ----
    Public Property ProcedureName As String
    ''' <summary>
    ''' Values and limits are kept as strings, so this class performs no numeric conversion or range
    ''' check. A blank cell stays distinct from zero.
    ''' </summary>
    Public Property ProcedureParameter As String
    Public Property ProcedureParameterType As String
    Public Property ProcedureLowLimit As String
    Public Property ProcedureHighLimit As String
    Public Property ProcedureUnits As String
    Public Property ProcedureCurrentValue As String

    ' ---- Unit Procedure (state machine level) ----
    Public Property UnitProcedureStep As String
    ''' <summary>
    ''' Every level after the procedure repeats the same seven-field shape. A Step name takes the
    ''' place of ProcedureName.
    ''' </summary>
    Public Property UnitProcedureParameter As String
    Public Property UnitProcedureParameterType As String
    Public Property UnitProcedureLowLimit As String
    Public Property UnitProcedureHighLimit As String
    Public Property UnitProcedureUnits As String
    Public Property UnitProcedureCurrentValue As String

    ' ---- Operation (executor) ----
    Public Property OperationStep As String
    Public Property OperationParameter As String
    Public Property OperationParameterType As String
    Public Property OperationLowLimit As String
    Public Property OperationHighLimit As String
    Public Property OperationUnits As String
    Public Property OperationCurrentValue As String

    ' ---- Phase (method level) ----
    Public Property PhaseStep As String
    ''' <summary>
    ''' The phase group alone has an eighth field, PhaseOrigin. The other groups carry no origin
    ''' column.
    ''' </summary>
    Public Property PhaseParameter As String
    Public Property PhaseParameterType As String
    Public Property PhaseLowLimit As String
    Public Property PhaseHighLimit As String
    Public Property PhaseUnits As String
    Public Property PhaseCurrentValue As String
    Public Property PhaseOrigin As String

End Class
