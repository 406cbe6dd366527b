/*
 * Reports the state of the scheduled task JALNOLIO-LCM-Service to signed-in users in the admin or
 * user role. A PUT with Command "getstate" maps the task state to a lowercase word, and any other
 * command answers "unknown".
 */
using Microsoft.AspNetCore.Mvc;
using JALNOLIO_LCM_Web;
using Microsoft.Win32.TaskScheduler;
using Microsoft.AspNetCore.Authorization;
using System;
using JALNOLIO_LCM_Web.Models;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;


namespace JALNOLIO_LCM_Web.Controllers
{
    [Route("api/[controller]")]
    [ApiController]
    [Authorize(Roles = "admin,user")]
    public class ServiceController : ControllerBase
    {
        [HttpPut]
        public JsonResult Put(Service Serv)
        {
            // The command match is exact and case-sensitive.
            if(Serv.Command== "getstate")
            {
                String taskName = "JALNOLIO-LCM-Service";
                String servicestate = "";

                TaskState taskState = GetTaskState(taskName);

                // States with no branch here, such as Queued, reach the final else.
                if (taskState == TaskState.Running)
                {
                    servicestate = "running";
                }
                else if (taskState == TaskState.Disabled)
                {
                    servicestate = "disabled";
                }
                else if (taskState == TaskState.Ready)
                {
                    servicestate = "ready";
                }
                else if (taskState == TaskState.Unknown)
                {
                    servicestate = "unknown";
                }
                else
                {
                    servicestate = "unkown";
                }

                return new JsonResult(servicestate);
            }
            else
            {
                return new JsonResult("unknown");
            }
        }

        // Method to get the status of a scheduled task
        static TaskState GetTaskState(string taskName)
        {
            // Same lookup as in EMCController: all task folders are searched, and a missing task
            // yields Unknown.
            using (TaskService ts = new TaskService())
            {
                Microsoft.Win32.TaskScheduler.Task task = ts.FindTask(taskName, true);

                if (task != null)
                {
                    return task.State; // Return the status of the task
                }

                return TaskState.Unknown;
            }
        }
    }
}
