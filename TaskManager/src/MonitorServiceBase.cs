using System;
using System.Collections;

namespace TaskManager
{
	/// <summary>
	/// 监控服务基类,它提供了监控服务的基本功能.同时提供了属性改变的事件.
	/// </summary>
	public abstract class MonitorServiceBase : IMonitorService
	{	
		/// <summary>
		/// 监控服务配置改变事件
		/// </summary>
		public event SettingChangedEventHandler SettingChanged;
		
		/// <summary>
		/// 服务名称
		/// </summary>
		private string _name;
		
		/// <summary>
		/// 启动方式
		/// </summary>
		private StartType _startType;
		
		/// <summary>
		/// 触发周期
		/// </summary>
		private int _interval;
		
		/// <summary>
		/// 触发器状态
		/// </summary>
		private TimerState _timerState;
		
		/// <summary>
		/// 指示是否处于暂停状态
		/// </summary>
		private bool _isPaused;
		
		/// <summary>
		/// 指示是否运行中
		/// </summary>
		private bool _isRunning;
		
		/// <summary>
		/// 启动参数
		/// </summary>
		protected Hashtable _parameters;

		/// <summary>
		/// 启时方法
		/// </summary>
		protected virtual void OnStart(string[] args)
		{
			_parameters = new Hashtable();
			
			if(args != null)
			{
				foreach(string arg in args)
				{
					if(!string.IsNullOrEmpty(arg))
					{
						// Each argument must contain '=', or item[1] throws; the value is all that
						// follows the first '='. A repeated key makes Hashtable.Add throw.
						string[] item = arg.Split(new char[] { '=' }, 2);
						_parameters.Add(item[0], item[1]);
					}
				}
			}
			// The flags are set only after all arguments parse, so a malformed argument leaves the
			// service not running.
			_isRunning = true;
			_isPaused = false;
		}

		/// <summary>
		/// 停时方法
		/// </summary>
		protected virtual void OnStop()
		{
			_isRunning = false;
			_isPaused = false;
		}

		/// <summary>
		/// 执行方法
		/// </summary>
		protected abstract void OnExecute();

		/// <summary>
		/// 暂停方法
		/// </summary>
		protected virtual void OnPause()
		{
			_isPaused = true;
		}

		/// <summary>
		/// 继续方法
		/// </summary>
		protected virtual void OnContiue()
		{
			_isPaused = false;
		}
		
		/// <summary>
		/// 当配置改变时调用的处理函数
		/// </summary>
		/// <param name="e">配置改变事件参数</param>
		protected void OnSettingChanged(SettingChangedEventArgs e)
		{
			// 如果指定此服务处理事件,则传递
			if(SettingChanged != null)
			{
				SettingChanged(this, e);
			}
		}		
        
		#region IService 成员
		/// <summary>
		/// 启时方法
		/// </summary>
		void IMonitorService.OnStart(string[] args)
		{
			this.OnStart(args);
		}
		
		/// <summary>
		/// 停时方法
		/// </summary>
		void IMonitorService.OnStop()
		{
			this.OnStop();
		}
		
		/// <summary>
		/// 执行方法
		/// </summary>
		void IMonitorService.OnExecute()
		{
			this.OnExecute();
		}

		/// <summary>
		/// 暂停方法
		/// </summary>
		void IMonitorService.OnPause()
		{
			this.OnPause();
		}

		/// <summary>
		/// 继续方法
		/// </summary>
		void IMonitorService.OnContiue()
		{
			this.OnContiue();
		}
		
		/// <summary>
		/// 服务名称
		/// </summary>
		public virtual string Name
		{
			get { return _name; }
			set 
			{
				if(_name != value)
				{
					// 定义配置改变事件参数
					SettingChangedEventArgs e = new SettingChangedEventArgs(_name);
					
					// 改变属性
					_name = value;

					// 发送属性已经改变消息
					OnSettingChanged(e);
				}
			}
		}	

		/// <summary>
		/// 启动方式,自动或手动 
		/// </summary>
		public virtual StartType StartType
		{
			get { return _startType; }
			set 
			{
				if(_startType != value)
				{
					_startType = value;
					
					// 发送属性已经改变消息
					OnSettingChanged(new SettingChangedEventArgs(Name));
				}
			}
		}
		
		/// <summary>
		/// 触发周期,单位为毫秒
		/// </summary>
		public virtual int Interval
		{
			get { return _interval; }
			set 
			{
				if(_interval != value)
				{
					_interval = value;
					
					// 发送属性已经改变消息
					OnSettingChanged(new SettingChangedEventArgs(Name));
				}
			}
		}
		
		/// <summary>
		/// 定时器状态
		/// </summary>
		public virtual TimerState TimerState
		{
			// Set by the entry when it first enables the timer; it stays null until then.
			get { return _timerState; }
			set { _timerState = value; }
		}

		/// <summary>
		/// 是否允许暂停
		/// </summary>
		public virtual bool CanPause
		{
			get { return true; }
		}
		
		/// <summary>
		/// 获取一个值,该值指示监控服务是否正在运行
		/// </summary>
		public virtual bool IsRunning
		{
			get { return _isRunning; }
		}
		
		/// <summary>
		/// 获取一个值,该值指示监控服务是否暂停
		/// </summary>
		public virtual bool IsPaused
		{
			get { return _isPaused; } 
		}
		#endregion
	}
}
