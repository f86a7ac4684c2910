Imports System
Namespace file
''' <summary>Esta interfaz la implementará todos aquellos objetos que quieran ser informados de los cambios que se 
''' realizan sobre los ficheros temporales, y configuraciones que alterna el TEF</summary>
Public Interface IFileEventListener

    ''' <summary>
    ''' Notifica un evento sobre un file por el que se ha preguntado
    ''' </summary>
    ''' <param name="pFile">Nombre del fichero que ha cambiado</param>
    ''' <param name="pStep">Paso en el que se ha quedado el evento, si es INSERT(1) o DELTTE(2)</param>
    ''' <param name="pEx">Si es un cambio de fichero erroneo si el parametro es null no ha habido ninguna 
    ''' eventualidad, en caso de que si halla una excepcion esta vendra informada en este parametro</param>

    Sub notifyFileEvent(ByVal pFile As String, ByVal pStep As Integer, ByVal pEx As System.Exception)


End Interface
End Namespace
