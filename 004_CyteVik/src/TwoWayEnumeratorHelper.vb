Imports System.Runtime.CompilerServices

''' <summary>
''' Extensão de IEnumerable para enumerador bidirecional
''' </summary>
Public Module TwoWayEnumeratorHelper
    ''' <summary>
    ''' Cria um IEnumerador bidirecional para IEnumerable
    ''' </summary>
    ''' <typeparam name="T">Tipo da propriedade</typeparam>
    ''' <param name="source">Enumerable</param>
    ''' <returns>ITwoWayEnumerator</returns>
    ''' <exception cref="ArgumentNullException">
    ''' Lançada se <paramref name="source"/> for nulo
    ''' </exception>
    <Extension()>
    Public Function GetTwoWayEnumerator(Of T)(source As IEnumerable(Of T)) As ITwoWayEnumerator(Of T)
        ' Checked here so a null source fails at this call, not later inside the wrapped
        ' enumerator.
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Each call takes a new enumerator from source.
        Return New TwoWayEnumerator(Of T)(source.GetEnumerator())
    End Function

End Module
