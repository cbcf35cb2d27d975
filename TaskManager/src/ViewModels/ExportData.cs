/*
 * Wraps one settable list of TaskItem objects in a class.
 */
using System.Collections.Generic;
using TaskManager.Models;

namespace TaskManager.ViewModels
{
    public class ExportData
    {
        /// <summary>
        /// Starts as an empty list, so a new instance never holds null.
        /// </summary>
        public List<TaskItem> Tasks { get; set; } = new List<TaskItem>();
    }
}
