/*
 * Declares two WCF request/reply service contracts in one XML namespace. IIxnoNor groups the
 * operations that act on a single engine, and IGalveLor holds service-wide queries and
 * notification settings. Clients call both through proxies generated from these interfaces, while
 * pushed events travel over the separate duplex contract.
 */
using System.ServiceModel;
using GALVEFEN.AEEngine;
using System.Xml.XPath;
using System.Xml.Serialization;
using GALVEFEN.AEClocks;
using NLog;

namespace GalveLor
{
    /// <summary>
    /// Every operation here except GetLastErrorMessage takes an engine ID as its first argument,
    /// which picks the engine the call applies to.
    /// </summary>
    [ServiceContract(Namespace = "http://engine-service.example")]
    public interface IIxnoNor
    {
        /// <summary>
        /// Return the last error message set in this class instance
        /// </summary>
        /// <returns></returns>
        [OperationContract]
        string GetLastErrorMessage();
        [OperationContract]
        EngineInfo GetEngineInfo(string engineID);

        /// <summary>
        /// The known types let the concrete Ethernet or serial config be serialized where the
        /// contract declares only the base IxnoNorConfig.
        /// </summary>
        [OperationContract]
        [ServiceKnownType(typeof(IxnoNorEnetConfig))]
        [ServiceKnownType(typeof(IxnoNorSerialConfig))]
        IxnoNorConfig GetEngineConfiguration(string engineID);

        [OperationContract]
        [ServiceKnownType(typeof(IxnoNorEnetConfig))]
        [ServiceKnownType(typeof(IxnoNorSerialConfig))]
        int SetEngineConfiguration(string engineID, IxnoNorConfig cfg);

        /// <summary>
        /// The parameter is typed as an interface, so WCF can only deserialize an instance whose
        /// concrete type it has been told about; IxnoNorClockFileStorage is the one listed here.
        /// </summary>
        [OperationContract]
        [ServiceKnownType(typeof(IxnoNorClockFileStorage))]
        [DeclareKnownType]
        int SetEngineStorageConfiguration(string engineID, IAEClockDataStorage iStg);

        /// <summary>
        /// The same known-type listing is needed on the return path, or a file-storage object could
        /// not be serialized back to the client.
        /// </summary>
        [OperationContract]
        [ServiceKnownType(typeof(IxnoNorClockFileStorage))]
        [DeclareKnownType]
        IAEClockDataStorage GetEngineStorageConfiguration(string engineID);

        [OperationContract]
        ClockInfo[] GetEngineClocksInfo(string engineID, string[] clockIDs);

        [OperationContract]
        ClockDetails LookUpEngineClockDetails(string engineID, string clockID, string clockSN, string clockName);

        [OperationContract]
        ClockDetails[] GetEngineClockDetails(string engineID, string[] clockIDs);

        [OperationContract]
        bool AddEngineClock(string engineID, ClockDetails details);

        [OperationContract]
        bool RemoveEngineClock(string engineID, string clockNameorID);

        [OperationContract]
        bool SetEngineClockDetails(string engineID, ClockDetails details);

        [OperationContract]
        int SendEngineCommand(string engineID, string command, string options);

        [OperationContract]
        int SendTerminalCommand(string engineID, string terminalID, string command, string options);
        
        [OperationContract]
        int DownloadEngineFileData(string engineID,
                                    string fileName,
                                    int writeLoc,
                                    int nBytes,
                                    byte[] data,
                                    string options
                                    );

        /// <summary>
        /// Because data is passed by ref, WCF sends the array in the request and returns the
        /// service's final array in the reply, which is how uploaded bytes reach the caller.
        /// </summary>
        [OperationContract]
        int UploadEngineFileData(string engineID,
                                    string fileName,
                                    int ReadLoc,
                                    int nBytes,
                                    ref byte[] data,
                                    string options);

        [OperationContract]
        int RunTerminalScript(string engineID, 
                              string scriptName,
                              string[] clockIDs);

        /// <summary>
        /// The out array travels only in the reply message, so the client sends nothing for it.
        /// </summary>
        [OperationContract]
        int GetUserEngineFiles(string engineID, out string[] engineFiles);

    }

    /// <summary>
    /// IGalveLor operations take no engine ID and apply to the service as a whole.
    /// </summary>
    [ServiceContract(Namespace = "http://engine-service.example")]
    public interface IGalveLor
    {
        [OperationContract]
        string GetVersion();

        [OperationContract]
        EngineInfo[] GetEngines();

        [OperationContract]
        IxnoNorNotificationSettings GetNotificationSettings();

        [OperationContract]
        bool SetNotificationSettings(IxnoNorNotificationSettings setting);

        [OperationContract]
        bool TestNotificationSettings(IxnoNorNotificationSettings setting);
    }
}
