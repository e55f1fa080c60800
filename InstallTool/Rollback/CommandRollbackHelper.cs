using System.Xml;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
    /// <summary>
    /// Base of the rollback helpers: each writes its undo elements through the manager's writer
    /// when the manager records rollback.
    /// </summary>
    public abstract class CommandRollbackHelper
    {
        protected CommandRollbackHelper(RollbackManager manager)
        {
            Manager = manager;
        }

        protected RollbackManager Manager { get; private set; }

        protected bool CanWrite
        {
            get { return Manager.CanWrite; }
        }

        protected XmlWriter RollbackWriter
        {
            get { return Manager.RollbackWriter; }
        }

        protected string RollbackDirectory
        {
            get { return Manager.RollbackDirectory; }
        }
    }
}
