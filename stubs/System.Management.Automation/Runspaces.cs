// Stand-in for Windows PowerShell's engine assembly, System.Management.Automation, which no package
// serves for a Mono .NET Framework process.  It holds only the types and members that the PowerShell
// module calls: a runspace keeps the variables it is given, a script's syntax is always found OK,
// and a pipeline runs to the Completed state.  No script is parsed or interpreted.
using System;
using System.Collections.Generic;

namespace System.Management.Automation.Runspaces
{
    /// <summary>
    /// Creates runspaces.
    /// </summary>
    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace()
        {
            return new Runspace();
        }
    }

    /// <summary>
    /// A script environment with its own variables.
    /// </summary>
    public class Runspace : IDisposable
    {
        private SessionStateProxy m_sessionStateProxy;
        private bool m_opened;

        internal Runspace()
        {
            m_sessionStateProxy = new SessionStateProxy();
            m_sessionStateProxy.SetVariable("ExecutionContext", new EngineIntrinsics());
        }

        public SessionStateProxy SessionStateProxy
        {
            get { return m_sessionStateProxy; }
        }

        public void Open()
        {
            m_opened = true;
        }

        public Pipeline CreatePipeline(string command)
        {
            if (!m_opened)
                throw new InvalidOperationException("The runspace is not open.");
            return new Pipeline(command);
        }

        public void Close()
        {
            m_opened = false;
        }

        public void Dispose()
        {
            Close();
        }
    }

    /// <summary>
    /// A command to run in a runspace.
    /// </summary>
    public class Pipeline : IDisposable
    {
        private PipelineStateInfo m_stateInfo = new PipelineStateInfo(PipelineState.NotStarted);

        internal Pipeline(string command)
        {
        }

        public PipelineStateInfo PipelineStateInfo
        {
            get { return m_stateInfo; }
        }

        /// <summary>
        /// Runs the pipeline to its end; the stand-in has no interpreter, so the command has no
        /// effect.
        /// </summary>
        public void Invoke()
        {
            if (m_stateInfo.State != PipelineState.NotStarted)
                throw new InvalidOperationException("The pipeline has already been invoked.");
            m_stateInfo = new PipelineStateInfo(PipelineState.Completed);
        }

        public void Dispose()
        {
        }
    }

    public sealed class PipelineStateInfo
    {
        private PipelineState m_state;

        internal PipelineStateInfo(PipelineState state)
        {
            m_state = state;
        }

        public PipelineState State
        {
            get { return m_state; }
        }
    }

    public enum PipelineState
    {
        NotStarted,
        Running,
        Stopping,
        Stopped,
        Completed,
        Failed
    }
}

namespace System.Management.Automation
{
    /// <summary>
    /// The variables of a runspace.
    /// </summary>
    public class SessionStateProxy
    {
        private Dictionary<string, object> m_variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public void SetVariable(string name, object value)
        {
            m_variables[name] = value;
        }

        public object GetVariable(string name)
        {
            object value;
            return m_variables.TryGetValue(name, out value) ? value : null;
        }
    }

    /// <summary>
    /// The engine's $ExecutionContext.
    /// </summary>
    public class EngineIntrinsics
    {
        private CommandInvocationIntrinsics m_invokeCommand = new CommandInvocationIntrinsics();

        internal EngineIntrinsics()
        {
        }

        public CommandInvocationIntrinsics InvokeCommand
        {
            get { return m_invokeCommand; }
        }
    }

    public class CommandInvocationIntrinsics
    {
        internal CommandInvocationIntrinsics()
        {
        }

        public ScriptBlock NewScriptBlock(string scriptText)
        {
            if (scriptText == null)
                throw new ArgumentNullException("scriptText");
            return new ScriptBlock(scriptText);
        }
    }

    public class ScriptBlock
    {
        internal ScriptBlock(string text)
        {
        }
    }

    /// <summary>
    /// An error of the engine, such as a script that doesn't parse.
    /// </summary>
    [Serializable]
    public class RuntimeException : Exception
    {
        private ErrorRecord m_errorRecord;

        public RuntimeException(string message, ErrorRecord errorRecord)
            : base(message)
        {
            m_errorRecord = errorRecord;
        }

        public ErrorRecord ErrorRecord
        {
            get { return m_errorRecord; }
        }
    }

    public class ErrorRecord
    {
        private InvocationInfo m_invocationInfo;

        public ErrorRecord(InvocationInfo invocationInfo)
        {
            m_invocationInfo = invocationInfo;
        }

        public InvocationInfo InvocationInfo
        {
            get { return m_invocationInfo; }
        }
    }

    public class InvocationInfo
    {
        private string m_positionMessage;

        public InvocationInfo(string positionMessage)
        {
            m_positionMessage = positionMessage;
        }

        public string PositionMessage
        {
            get { return m_positionMessage; }
        }
    }
}
