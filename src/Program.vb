' Runs one native toolpath job from files in a Temp folder next to the application's parent
' directory, then writes the engine's binary toolpath output there. Main builds every path from
' the base directory and hands them to PerformJob. PerformJob picks pre-drill or normal submission
' by whether the pre-drill XML exists. Both routes share DisplayAndProcessJob for fetching
' results. Any negative engine code or thrown exception ends up as one appended line in
' ErrorFromVolumill.txt.
Imports System.IO
Module Program
  ''' <summary>
  ''' Ansi marshals the path strings as single-byte ANSI text. Every call site in this module passes
  ''' 0 for the trailing dummy argument.
  ''' </summary>
  Private Declare Ansi Function submitVoluMill2dJobXMLDXF Lib ".\VoluMillEngines.dll" Alias "submitVoluMill2dJobXMLDXF" (xmlPath As String, dxfPath As String, dummy As Integer) As Integer
  Private Declare Ansi Function submitVoluMill2dJobXMLDXFPreDrill Lib ".\VoluMillEngines.dll" Alias "submitVoluMill2dJobXMLDXFPreDrill" (xmlPath As String, dxfPath As String, xmlpreDrillPath As String, dummy As Integer) As Integer
  Private Declare Ansi Function getToolpathRecordsBinaryFile Lib ".\VoluMillEngines.dll" Alias "getToolpathRecordsBinaryFile" (JobID As Integer, OutputFile As String) As Integer
  Private Declare Ansi Function getPreDrilledHolesFiles Lib ".\VoluMillEngines.dll" Alias "getPreDrilledHolesFiles" (JobID As Integer, holesOutputFile As String, helixesOutputFile As String) As Integer
  Private Declare Ansi Function getProgress Lib ".\VoluMillEngines.dll" Alias "getProgress" (JobID As Integer) As Double
  Private Declare Ansi Function displayProgressDialogForJobId Lib ".\VoluMillResources.dll" Alias "displayProgressDialogForJobId" (JobID As Integer) As Integer
  ''' <summary>
  ''' Shared by Main and ErrorFromVolumill. It must be assigned before any error is logged, so that
  ''' the log path resolves under the base directory.
  ''' </summary>
  Private appPath As String
  Sub Main()
    ' BaseDirectory normally ends with a separator, so the interpolations below yield paths such
    ' as base\..\Temp\ToVoluMill.xml without adding a slash.
    appPath = AppDomain.CurrentDomain.BaseDirectory
    Dim xmlPath As String = $"{appPath}..\Temp\ToVoluMill.xml"
    Dim dxfPath As String = $"{appPath}..\Temp\ToVoluMill.dxf"
    Dim xmlpreDrillPath As String = $"{appPath}..\Temp\ToVoluMillPreDrill.xml"
    Dim outputPath As String = $"{appPath}..\Temp\ToXCAP.dat"
    Dim outHelixesPath As String = $"{appPath}..\Temp\OutHelixesPath.xml"
    Dim outHolesPath As String = $"{appPath}..\Temp\ToXcapPreDrill.xml"
    Dim busyPath As String = $"{appPath}..\Temp\Busy.txt"
    Try
      PerformJob(xmlpreDrillPath, xmlPath, dxfPath, outputPath, outHelixesPath, outHolesPath)
    Catch ex As DllNotFoundException
      ' A missing native DLL is logged with its message alone, without the timestamp the other
      ' failures get.
      ErrorFromVolumill(ex.Message)
    Catch ex As Exception
      ' Catches anything else escaping the job flow, so Main never ends with an unhandled
      ' exception. Logging itself cannot throw here, because ErrorFromVolumill swallows its own
      ' failures.
      ErrorFromVolumill(Now & ": " & ex.Message)
    End Try
  End Sub
  Private Sub PerformJob(xmlpreDrillPath As String, xmlPath As String, dxfPath As String, outputPath As String, outHelixesPath As String, outHolesPath As String)

    ' The mere presence of ToVoluMillPreDrill.xml selects the mode. If the file exists, submission
    ' includes pre-drill data and the hole and helix files are requested. If not, only the
    ' toolpath is produced.
    If File.Exists(xmlpreDrillPath) Then
      ProcessPreDrillJob(xmlPath, dxfPath, xmlpreDrillPath, outputPath, outHelixesPath, outHolesPath)
      Return
    End If

    ProcessNormalJob(xmlPath, dxfPath, outputPath)
  End Sub

  Private Sub ProcessPreDrillJob(xmlPath As String, dxfPath As String, xmlpreDrillPath As String, outputPath As String, outHelixesPath As String, outHolesPath As String)
    Dim id = submitVoluMill2dJobXMLDXFPreDrill(xmlPath, dxfPath, xmlpreDrillPath, 0)
    ' The submit call returns the job id when it is zero or positive, and an error code when it is
    ' negative. For example, -1004 is logged as "<now>: -1004 : Job introuvable" and nothing is
    ' fetched.
    If id < 0 Then
      HandleJobError(id)
      Return
    End If
    DisplayAndProcessJob(id, outputPath, outHelixesPath, outHolesPath)
  End Sub

  Private Sub ProcessNormalJob(xmlPath As String, dxfPath As String, outputPath As String)
    Dim id = submitVoluMill2dJobXMLDXF(xmlPath, dxfPath, 0)
    If id < 0 Then
      HandleJobError(id)
      Return
    End If
    ' Empty strings tell DisplayAndProcessJob that no hole or helix files are wanted for a normal
    ' job.
    DisplayAndProcessJob(id, outputPath, "", "")
  End Sub

  Private Sub HandleJobError(errorId As Integer)
    ErrorFromVolumill(Now & ": " & GetErrorMessage(errorId))
  End Sub

  Private Sub DisplayAndProcessJob(jobId As Integer, outputPath As String, outHelixesPath As String, outHolesPath As String)

    ' The progress dialog is shown for the job before any results are requested. The toolpath
    ' fetch runs only after this call returns.
    displayProgressDialogForJobId(jobId)
    getToolpathRecordsBinaryFile(jobId, outputPath)
    ' Only this second call's result is checked. A negative value is mapped through
    ' GetErrorMessage and stops processing, so hole and helix files are then not requested.
    Dim returnValue = getToolpathRecordsBinaryFile(jobId, outputPath)
    If returnValue < 0 Then
      ErrorFromVolumill(Now & ": " & GetErrorMessage(returnValue))
      Return
    End If
    ' Both output paths must be non-empty. The normal-job route passes two empty strings, so it
    ' never reaches the hole and helix request.
    If Not outHelixesPath = "" And Not outHolesPath = "" Then
      ' The argument order is holes file first, then helixes file, matching the native
      ' declaration. This is the reverse of this method's own parameter order.
      getPreDrilledHolesFiles(jobId, outHolesPath, outHelixesPath)
    End If
  End Sub
  ''' <summary>
  ''' Maps engine return codes to French user messages, each prefixed with the numeric code. Codes
  ''' -1000 to -1050 describe errors and -2000 to -2003 describe warnings. Any other value,
  ''' including a positive one, falls to the unknown-code message. Many texts end with trailing
  ''' spaces, which are written to the log unchanged.
  ''' </summary>
  Private Function GetErrorMessage(errorId As Integer) As String
    Select Case errorId
      Case -1000
        Return $"{errorId} : Erreur d'authentification"
      Case -1001
        Return $"{errorId} : Échec de la connexion"
      Case -1002
        Return $"{errorId} : Il n'y a pas une seule région"
      Case -1003
        Return $"{errorId} : Clé publique introuvable"
      Case -1004
        Return $"{errorId} : Job introuvable"
      Case -1005
        Return $"{errorId} : Impossible d'obtenir les serveurs"
      Case -1006
        Return $"{errorId} : Données de trajectoire corrompues"
      Case -1007
        Return $"{errorId} : Erreur interne de VoluMill"
      Case -1008
        Return $"{errorId} : Annulation de l'utilisateur"
      Case -1009
        Return $"{errorId} : Client obsolète"
      Case -1010
        Return $"{errorId} : Ouverture des poches non autorisée"
      Case -1011
        Return $"{errorId} : Version d'essai expirée"
      Case -1012
        Return $"{errorId} : Diamètre de l'outil trop petit"
      Case -1013
        Return $"{errorId} : Aucun chemin d'outil généré"
      Case -1014
        Return $"{errorId} : Licence invalide  "
      Case -1015
        Return $"{errorId} : Licence expirée  "
      Case -1016
        Return $"{errorId} : Licence insuffisante  "
      Case -1017
        Return $"{errorId} : Maintenance expirée  "
      Case -1018
        Return $"{errorId} : Code d'activation invalide  "
      Case -1019
        Return $"{errorId} : Code d'activation déjà utilisé  "
      Case -1020
        Return $"{errorId} : Client de licence réseau non autorisé  "
      Case -1021
        Return $"{errorId} : Pas assez de licences réseau disponibles  "
      Case -1022
        Return $"{errorId} : Aucun stock défini  "
      Case -1023
        Return $"{errorId} : Aucune pièce définie  "
      Case -1024
        Return $"{errorId} : Serveur de licence obsolète  "
      Case -1025
        Return $"{errorId} : Données de trous pré-percés corrompues  "
      Case -1026
        Return $"{errorId} : Diamètre des trous pré-percés incorrect  "
      Case -1027
        Return $"{errorId} : Les coordonnées du point de pré-perçage ne sont pas valide  "
      Case -1028
        Return $"{errorId} : La coupe latérale des trous pré-percés a touché la limite  "
      Case -1029
        Return $"{errorId} : Le trou pré-percé a touché la limite  "
      Case -1030
        Return $"{errorId} : Le trou pré-percé n'est pas suffisamment profond  "
      Case -1031
        Return $"{errorId} : Licence retournée  "
      Case -1032
        Return $"{errorId} : Base de données de conseiller d'usinage corrompue  "
      Case -1033
        Return $"{errorId} : Syntaxe SQL incorrecte pour le conseiller d'usinage  "
      Case -1034
        Return $"{errorId} : Nombre de flûtes d'usinage trop petit  "
      Case -1035
        Return $"{errorId} : Mouvement d'approche invalide pour le tournage  "
      Case -1036
        Return $"{errorId} : Mouvement de départ invalide pour le tournage  "
      Case -1037
        Return $"{errorId} : Retour en cours de processus invalide pour le tournage  "
      Case -1038
        Return $"{errorId} : Paramètres de retour en cours de processus invalides pour le tournage  "
      Case -1039
        Return $"{errorId} : Erreur d'écriture du fichier de modèle  "
      Case -1040
        Return $"{errorId} : Erreur de lecture du fichier de modèle  "
      Case -1041
        Return $"{errorId} : Format de fichier de modèle incorrect  "
      Case -1042
        Return $"{errorId} : GUID du modèle manquant  "
      Case -1043
        Return $"{errorId} : Fichier des colonnes du modèle manquant  "
      Case -1044
        Return $"{errorId} : Nom du modèle manquant  "
      Case -1045
        Return $"{errorId} : Noms de modèles en double  "
      Case -1046
        Return $"{errorId} : Erreur lors de la création des dossiers de modèles  "
      Case -1047
        Return $"{errorId} : Axe de rotation manquant pour le palindromique  "
      Case -1048
        Return $"{errorId} : Trop de passes  "
      Case -1049
        Return $"{errorId} : Scission du chemin d'outil palindrome  "
      Case -1050
        Return $"{errorId} : Contenance négative du stock et du matériau  "
      Case -2000
        Return $"{errorId} : Avertissement  laisser des scallops  "
      Case -2001
        Return $"{errorId} : Avertissement  le chemin d'outil 'Plongée Aucune' est ignoré  "
      Case -2002
        Return $"{errorId} : Avertissement  chemin d'outil 'Retour en cours de processus' incomplet  "
      Case -2003
        Return $"{errorId} : Avertissement  chemin d'outil modifié  "
      Case Else
        Return $"{errorId} : Code d'erreur inconnu  "
    End Select
  End Function

  ''' <summary>
  ''' Opens the log in append mode, so earlier entries are kept and each call adds one line. Using
  ''' closes and flushes the writer even if WriteLine fails.
  ''' </summary>
  Private Sub ErrorFromVolumill(err As String)
    Try
      Dim errorLogPath = Path.Combine(appPath, "..\Temp\ErrorFromVolumill.txt")
      Using writer As New StreamWriter(errorLogPath, True)
        writer.WriteLine(err)
      End Using
    Catch ex As Exception
    End Try
  End Sub


End Module
