''' <summary>
''' Holds a shared DAO engine, which frmMain uses to repair and compact the base.
''' </summary>
Module UpgradeSupport
    Friend DAODBEngine_definst As New DAO.DBEngine
End Module
