using System;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;

namespace GalveLor
{
    /// <summary>
    /// Mono's WCF ignores [ServiceKnownType] on synchronous operations, so an interface-typed
    /// parameter or result cannot carry its concrete type. This declares such a part as the
    /// operation's known type that implements the interface, on the service and the client alike.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class DeclareKnownTypeAttribute : Attribute, IOperationBehavior
    {
        static void Declare(OperationDescription od)
        {
            foreach (MessageDescription md in od.Messages)
            {
                foreach (MessagePartDescription part in md.Body.Parts)
                    DeclarePart(od, part);
                DeclarePart(od, md.Body.ReturnValue);
            }
        }

        static void DeclarePart(OperationDescription od, MessagePartDescription part)
        {
            if (part == null || part.Type == null || !part.Type.IsInterface)
                return;
            foreach (Type t in od.KnownTypes)
            {
                if (part.Type.IsAssignableFrom(t))
                {
                    part.Type = t;
                    return;
                }
            }
        }

        public void AddBindingParameters(OperationDescription od, BindingParameterCollection parameters) { }
        public void ApplyClientBehavior(OperationDescription od, ClientOperation proxy) { Declare(od); }
        public void ApplyDispatchBehavior(OperationDescription od, DispatchOperation dispatch) { Declare(od); }
        public void Validate(OperationDescription od) { }
    }
}
