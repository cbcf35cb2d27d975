using System;

namespace TaskManager
{
	/// <summary>
	/// 配置改变类型
	/// </summary>
	public delegate void SettingChangedEventHandler(
	    object sender, SettingChangedEventArgs e);

	/// <summary>
	/// 监控服务配置改变时引发事件参数
	/// </summary>
	public sealed class SettingChangedEventArgs : EventArgs
	{
		/// <summary>
		/// 旧名称
		/// </summary>
		private string _oldName;
		
		/// <summary>
		/// 构造函数
		/// </summary>
		/// <param name="oldName">旧名称</param>
		public SettingChangedEventArgs(string oldName)
		{
			// Holds the name before the change; it is null when a name is first set on a new
			// service.
			_oldName = oldName;
		}

		/// <summary>
		/// 属性
		/// </summary>
		public string OldName
		{
			get { return _oldName; }
		}
	}
}
