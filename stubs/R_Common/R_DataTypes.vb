' Stand-in for the maker's common library R_Common, which can't be had: only the types and
' members that R_BackEnd uses.
Imports System.ServiceModel

Public Class R_DTOBase
End Class

Public Enum eCRUDMode
    AddMode
    EditMode
End Enum

#Region "Licence and activation"
Public Class R_LicenseActivationDTO
    Public Property CCOMPANY_ID As String
    Public Property CAPPLICATION_ID As String
End Class

Public Class R_LicenseActivationResult
    Public Property IsSuccess As Boolean
    Public Property Exception As String
End Class
#End Region

#Region "Locking, mail merge and pivot"
Public Class R_LockPar
    Public Property Company_Id As String
    Public Property User_Id As String
    Public Property Program_Id As String
    Public Property Table_Name As String
    Public Property Key_Value As String
End Class

Public Class R_UnlockPar
    Inherits R_LockPar
End Class

Public Structure R_StructureLockResult
    Public IsSuccess As Boolean
    Public LockBy As String
    Public Message As String
End Structure

Public Class R_MailMergePar
    Public Property CCOMPANY_ID As String
    Public Property CPROGRAM_ID As String
    Public Property CTEMPLATE_ID As String
    Public Property CTEMPLATE_NAME As String
    Public Property OTEMPLATE_DATA As Byte()
End Class

Public Class R_PivotPar
    Public Property CCOMPANY_ID As String
    Public Property CUSER_ID As String
    Public Property CPROGRAM_ID As String
    Public Property CTEMPLATE_ID As String
    Public Property LTEMPLATE_BROADCAST As Boolean
    Public Property OTEMPLATE_DATA As Byte()
    Public Property CBY As String
End Class
#End Region

#Region "Upload and process"
Public Structure R_UploadAndProcessKey
    Public COMPANY_ID As String
    Public USER_ID As String
    Public KEY_GUID As String
End Structure

Public Class R_UploadData
    Public Property Key As R_UploadAndProcessKey
    Public Property SEQ_NO As Integer
    Public Property DATA As Byte()
End Class

Public Enum eUploadType
    AttachFile
    BatchProcess
    ProcessFile
End Enum

Public Class R_UploadFile
    Public Property FileName As String
    Public Property FileExtension As String
End Class

Public Class R_UploadCommand
    Public Property Key As R_UploadAndProcessKey
    Public Property UploadType As eUploadType
    Public Property ClassName As String
    Public Property File As R_UploadFile
    Public Property UserParameters As Dictionary(Of String, Object)
End Class

Public Structure R_BatchProcessPar
    Public Key As R_UploadAndProcessKey
    Public BigObject As Byte()
    Public UserParameters As Dictionary(Of String, Object)
End Structure

Public Structure R_AttachFilePar
    Public Key As R_UploadAndProcessKey
    Public File As R_UploadFile
    Public BigObject As Byte()
    Public UserParameters As Dictionary(Of String, Object)
End Structure

Public Structure R_ProcessFilePar
    Public Key As R_UploadAndProcessKey
    Public FilePath As String
    Public UserParameters As Dictionary(Of String, Object)
End Structure

Public Interface R_IBatchProcess
    Sub R_BatchProcess(ByVal poBatchProcessPar As R_BatchProcessPar)
End Interface

Public Interface R_IAttachFile
    Sub R_AttachFile(ByVal poAttachFilePar As R_AttachFilePar)
End Interface

Public Interface R_IProcessFile
    Sub R_ProcessFile(ByVal poProcessFilePar As R_ProcessFilePar)
End Interface

Public Structure R_ErrorStatusReturn
    Public SeqNo As Integer
    Public ErrorMessage As String
End Structure

Public Structure R_MonitoringReturn
    Public IStep As Integer
    Public lFinish As Boolean
    Public ProcessStatus As String
End Structure
#End Region

#Region "E-mail engine"
<ServiceContract>
Public Interface IR_EmailEngineService
    <OperationContract>
    <FaultContract(GetType(R_ServiceExceptions))>
    Sub Svc_R_EmailEngineLoadData(ByVal poData As R_EmailEngineDataPar)

    <OperationContract>
    <FaultContract(GetType(R_ServiceExceptions))>
    Function Svc_R_EmailEngineProcessData(ByVal poData As R_EmailEngineCommandPar) As String
End Interface

Public Structure R_EmailEngineDataPar
    Public Key As R_UploadAndProcessKey
    Public SEQ_NO As Integer
    Public DATA As Byte()
End Structure

Public Class R_EmailEngineMessage
    Public Property EMAIL_FROM As String
    Public Property EMAIL_TO As String
    Public Property EMAIL_CC As String
    Public Property EMAIL_BCC As String
    Public Property EMAIL_SUBJECT As String
    Public Property EMAIL_BODY As String
    Public Property FLAG_HTML As Boolean
End Class

''' <summary>
''' An attachment or embedded file, whose bytes were stored as chunks under Key.
''' </summary>
Public Class R_EmailEngineFile
    Public Property Key As R_UploadAndProcessKey
    Public Property FileId As String
    Public Property FileName As String
    Public Property FileExtension As String
End Class

Public Class R_EmailEngineCommandPar
    Public Property COMPANY_ID As String
    Public Property USER_ID As String
    Public Property PROGRAM_ID As String
    Public Property Message As R_EmailEngineMessage
    Public Property Attachments As List(Of R_EmailEngineFile)
    Public Property Embeddeds As List(Of R_EmailEngineFile)
End Class
#End Region
