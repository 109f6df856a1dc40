/*
 * Named-pipe contract: start a shadow copy of a file under a caller-chosen Guid, poll its result,
 * then release it.
 */
using System;
using System.ServiceModel;

namespace ValraTia.ShadowCopySvcLib.Contract
{
    [ServiceContract(SessionMode = SessionMode.Allowed)]
    public interface IShadowCopySvc
    {
        /// <summary>
        /// The caller gets no reply or fault, so it must poll GetResult with the same ID.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void MakeShadowCopy(string pstFilePath, Guid ID);

        [OperationContract]
        void ReleaseShadowCopy(Guid ID);

        [OperationContract]
        ShadowResult GetResult(Guid ID);
    }
}
