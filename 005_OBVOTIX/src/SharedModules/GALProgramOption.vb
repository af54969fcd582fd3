Namespace Global.OBVOTIXSharedModules

    ''' <summary>
    ''' The programs of the suite that the update service and the Service Assistant know by name.
    ''' UNKNOWN (-1) stands for no program.
    ''' </summary>
    Public Enum GALProgramOption
        UNKNOWN = -1
        All
        PC_JIMS
        Pretrial
        Imaging
        Probation
        Jury
        Prosecutor_Online
        EPay
        Bailiff
        Public_Defender
        Drop_Box
        Employee_Management
        OnBase_Security
        SQL400Editor
        GALAppPublisher
        GALSupportDashboard
        PCJIMSMain
        PCJIMSBailiff
        PCJIMSDropBox
        PCJIMSEpay
        PCJIMSImaging
        PCJIMSJury
        PCJIMSProbation
        PCJIMSProsecutor
        PCJIMSPublicDefender
        UpdateService
        OBVOTIX
        JIMASSERVICEASSISTANT
        MASTER_PORTAL
        NEWREPORTS
        NET_FRAMEWORK
        SQL
        SQL_UPDATE_MANAGER
        SQUIRRELS_UPDATER
        ELEMENTSUPDATER
        VCDIST
        JSONCONLOG
        CSM
        DTN
        ICS
        IMC
        LSM
        NSM
        PGM
        PHM
        PLM
        PSC
        PSM
        PSVSM
    End Enum

End Namespace
