Imports System.Collections.ObjectModel
Imports System.Data.Common


''' <summary>
''' One stored procedure call. Params returns the provider-neutral DbParameter type, so its items
''' fit any DbCommand. The ID and timestamp values are settable because they hold output results.
''' The Need properties are read-only, so callers cannot change whether those outputs apply.
''' </summary>
Public Interface IDBStoredProc
    ''' <summary>The Stored Procedure Name.</summary>
    Property StoredProcName() As String
    ''' <summary>The Stored Procedure Parameter Names.</summary>
    Property ParamNames() As String()
    ''' <summary>The Stored Procedure Parameter Values.</summary>
    Property ParamValues() As Object()
    ''' <summary>The Stored Procedure ID (Output) Parameter Name.</summary>
    Property IDFieldName() As String
    ''' <summary>The Stored Procedure ID (Output) Parameter Value.</summary>
    Property IDFieldValue() As Long
    ''' <summary>The Stored Procedure TimeStamp (Output) Parameter Name.</summary>
    Property TimeStampFieldName() As String
    ''' <summary>The Stored Procedure TimeStamp (Output) Parameter Value.</summary>
    Property TimeStampFieldValue() As Object
    ''' <summary>Does it need an ID (Output) Parameter</summary>
    ReadOnly Property NeedIDFieldValue() As Boolean
    ''' <summary>Does it need a TimeStamp (Output) Parameter</summary>
    ReadOnly Property NeedTimeStampFieldValue() As Boolean
    ''' <summary>Error Checking before Execution</summary>
    Function Check() As Boolean
    ''' <summary>Build the Procedure Parameters into a collection</summary>
    ''' <returns>A Collection of Parameters to be added to the command</returns>
    Function Params() As Collection(Of DbParameter)
End Interface
