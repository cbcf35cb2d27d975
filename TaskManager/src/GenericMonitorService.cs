/*
 * Exposes the lifecycle callbacks of MonitorServiceBase as public events, so a host can supply
 * start, stop, execute, pause and continue logic by attaching handlers rather than subclassing.
 * For start, stop, pause and continue, the base implementation runs first and the matching event
 * is raised afterwards. Execute raises its event directly. Events with no subscribers are skipped.
 */
using System;
using System.ServiceProcess;
using Microsoft.Practices.EnterpriseLibrary.Common.Configuration;
namespace TaskManager
{
    public class GenericMonitorService : MonitorServiceBase
    {
        #region 类型定义
        /// <summary>
        /// 定义服务启动事件参数的类型。
        /// </summary>
        public sealed class StartEventArgs : EventArgs
        {
            #region 私有域
            /// <summary>
            /// Holds the array passed to the constructor as is, and it may be null.
            /// </summary>
            private string[] _arguments = null;
            #endregion
            #region 构造方法
            /// <summary>
            /// 使用指定的参数初始化 <see cref="StartEventArgs"/> 类的
            /// 新实例。
            /// </summary>
            /// <param name="arguments">服务启动时设定的参数</param>
            public StartEventArgs(string[] arguments)
            {
                _arguments = arguments;
            }
            #endregion
            #region 属性
            /// <summary>
            /// 获取服务启动时设定的参数。
            /// </summary>
            public string[] Arguments
            {
                get
                {
                    // Hands out a copy so a handler that edits the array cannot change what later
                    // handlers see. A null array is returned as null rather than cloned.
                    return _arguments == null ? _arguments : _arguments.Clone() as string[];
                }
            }
            #endregion
        }
        /// <summary>
        /// 用于处理服务启动事件的方法。
        /// </summary>
        /// <param name="sender">引发事件的对象。</param>
        /// <param name="e">包含事件信息的 <see cref="StartEventArgs"/> 对象。</param>
        public delegate void StartEventHandler(object sender, StartEventArgs e);
        #endregion
        #region 事件成员
        /// <summary>
        /// 服务启动时引发的事件。
        /// </summary>
        public event StartEventHandler Start;
        /// <summary>
        /// 服务停止时引发的事件。
        /// </summary>
        public event EventHandler Stop;
        /// <summary>
        /// 服务执行时引发的事件。
        /// </summary>
        public event EventHandler Execute;
        /// <summary>
        /// 服务暂停时引发的事件。
        /// </summary>
        public event EventHandler Pause;
        /// <summary>
        /// 服务暂停之后继续时引发的事件。
        /// </summary>
        public event EventHandler Continue;
        #endregion
        protected override void  OnStart(string[] args)
        {
            base.OnStart(args);
            // The event field is null when no handler is attached, so this check avoids a
            // NullReferenceException on invocation.
            if (Start != null)
            {
                Start(this, new StartEventArgs(args));
            }
        }

        protected override void  OnStop()
        {
            base.OnStop();
            if (Stop != null)
            {
                Stop(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Raises Execute only. Unlike the other overrides, it does not call the base method first.
        /// </summary>
        protected override void OnExecute()
        {
            if (Execute != null)
            {
                Execute(this, EventArgs.Empty);
            }
        }

        protected override void OnPause()
        {
            base.OnPause();
            if (Pause != null)
            {
                Pause(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Resumes through the base class first, then notifies Continue handlers.
        /// </summary>
        protected override void OnContiue()
        {
            base.OnContiue();
            if (Continue != null)
            {
                Continue(this, EventArgs.Empty);
            }
        }
    }
}
