using System.ServiceModel;
using NLog;
using GALVEFEN.AEClocks;
using GALVEFEN.AEEngine;

namespace GalveLor
{
    /// <summary>
    /// Kinds of service-level change sent to clients through OnEngineServiceEvent.
    /// </summary>
    public enum EngineServiceEvent { Add, Remove, Stop, Start, Pause };

    /// <summary>
    /// Duplex contract: a client must implement IIxnoNorEventCallBack, which the service uses to
    /// push engine, clock and clock-data events back.
    /// </summary>
    [ServiceContract(Namespace = "http://engine-service.example", CallbackContract = typeof(IIxnoNorEventCallBack))]
    public interface IIxnoNorEvents
    {
        /// <summary>
        /// Called once by the client to attach to the service
        /// </summary>
        /// <returns></returns>
        [OperationContract]
        bool ConnectService();

        /// <summary>
        /// Called by the client to disconnect from the service
        /// </summary>
        [OperationContract]
        void DisconnectService();

        /// <summary>
        /// The operation will disconnect the calling client
        /// class from all currently connected services.
        /// </summary>
        [OperationContract]
        void DisconnectClient();

        /// <summary>
        /// Allows the client to connect to an Engine's event stream
        /// </summary>
        /// <param name="engineID"></param>
        /// <returns></returns>
        [OperationContract]
        bool ConnectEngine(string engineID);

        /// <summary>
        /// Disconnect to an Engine's event stream.
        /// </summary>
        /// <param name="engineID"></param>
        /// <returns></returns>
        [OperationContract]
        bool DisconnectEngine(string engineID);

        /// <summary>
        /// Allows a client to connect to a specific clock's data event stream
        /// </summary>
        /// <param name="engineID"></param>
        /// <param name="clockName"></param>
        /// <returns></returns>
        [OperationContract]
        bool ConnectClockData(string engineID, string clockName);

        /// <summary>
        /// Disconnect from a clock's data event stream
        /// </summary>
        /// <param name="engineID"></param>
        /// <param name="clockName"></param>
        /// <returns></returns>
        [OperationContract]
        bool DisconnectClockData(string engineID, string clockName);
    }

    /// <summary>
    /// Every callback is one-way, so the service does not wait for a client to handle an event, and
    /// a client cannot return a result or fault.
    /// </summary>
    public interface IIxnoNorEventCallBack
    {
        [OperationContract(IsOneWay = true)]
        void OnEngineEvent(IxnoNorEventArg arg);

        [OperationContract(IsOneWay = true)]
        void OnEngineClockEvent(IxnoNorClockEventArg arg);

        /// <summary>
        /// Reports a service-level change, such as an engine being added, removed, started, stopped
        /// or paused, together with that engine's info.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void OnEngineServiceEvent(EngineServiceEvent e, EngineInfo info);

        /// <summary>
        /// Only sent for clocks the client has subscribed to through ConnectClockData.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void OnClockDataEvent(ClockDataEventArgs arg);
    }

}
