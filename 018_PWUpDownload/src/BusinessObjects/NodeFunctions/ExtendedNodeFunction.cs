/*
 * Runs a node function only on nodes that support its use case, connecting an offline node first
 * and, after execution, disconnecting it again if it started without a connection. Nodes that lack
 * the use case, or fail to connect, go to ProcessNextNode and never reach base.Execute.
 */
using PWUpDownload.BusinessObjects;
using PWID;

namespace PWUpDownload.BusinessObjects.NodeFunctions
{
    /// <summary>
    /// Implements common logic for extended node functions
    /// </summary>
    public abstract class ExtendedNodeFunction : NodeFunction
    {
        public ExtendedNodeFunction(IPACTwareProject proj)
            : base(proj)
        {
        }

        protected override void Execute(Node node)
        {
            if (node.UseCaseSupported(UseCase))
            {
                if (node.OnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
                {
                    // NeedsAutomaticMode is set before ConnectNode so the flag is already in place
                    // when the connection is made.
                    node.NeedsAutomaticMode = true;
                    if (!mPWProject.ConnectNode(node.ID, false))
                    {
                        ProcessNextNode(node, true);
                        return;
                    }
                }
                base.Execute(node);
            }
            else
            {
                ProcessNextNode(node, true);
            }
        }

        protected override void PostExecution(Node node)
        {
            DisconnectHelper(node);
        }

        private void DisconnectHelper(Node n)
        {
            // Only a node whose initial state was no connection is disconnected, and only if it
            // now shows a known connected state, so nodes that were connected beforehand stay
            // connected.
            if (n.OnlineState != PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION
                && n.OnlineState != PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN
                && n.InitialOnlineState == PACTwareEnumNodeOnlineState.ID_OSTATE_NOCONNECTION)
            {
                mPWProject.DisconnectNode(n.ID);
            }
        }

    }
}
