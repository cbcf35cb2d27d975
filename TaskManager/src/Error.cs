using System;
using System.Resources;

namespace TaskManager
{
	
	/// <summary>
	///  错误代码及信息常量类
	/// </summary>
	public sealed class Error
	{
		/// <summary>
		///  禁止外部创建实例
		/// </summary>
		private Error()
		{}
		
		/// <summary>
		///  服务未启动
		/// </summary>
		public static void NotStartup()
		{
			// Throws unconditionally, so a call to this member never returns normally.
			throw new ArgumentException("This service is disabled.");
		}

		/// <summary>
		/// IMonitorService为null
		/// </summary>
		public static void NullIMonitorService()
		{
			// Throws unconditionally. A null parameter name is passed, so the exception carries
			// only the message.
			throw new ArgumentNullException(null, "IMonitorSercie is null");
		}
	}
}
