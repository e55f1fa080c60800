/*
 * Queues parameterless handlers and runs them in order on Commit, which then empties the queue.
 * Add appends another instance's handlers to this one. The list constructor uses the given list
 * itself as the queue.
 */
using System.Collections.Generic;

namespace Fendelor.InstallManager.InstallTool.Rollback
{
    public class RollbackInstance
    {
        public delegate void RollbackCommandHandler();

        internal List<RollbackCommandHandler> Commands { get; set; }

        public RollbackInstance()
        {
            Commands = new List<RollbackCommandHandler>();
        }

        public RollbackInstance(List<RollbackCommandHandler> commands)
        {
            Commands = commands;
        }

        public void Commit()
        {
            foreach (RollbackCommandHandler command in Commands)
            {
                command();
            }

            Commands.Clear();
        }

        public void Add(RollbackInstance rollbackTag)
        {
            Commands.AddRange(rollbackTag.Commands);
        }
    }
}
