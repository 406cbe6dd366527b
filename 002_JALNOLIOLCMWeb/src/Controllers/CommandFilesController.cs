/*
 * Returns, to callers holding the admin or user role, the names of the .mlc files in the
 * LCMCommands subfolder as one comma-separated JSON string.
 */
using System.IO;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Newtonsoft.Json;

namespace JALNOLIO_LCM_Web.Controllers
{
    [Route("api/[controller]")]
    [ApiController]
    [Authorize(Roles = "admin,user")]
    public class CommandFilesController : ControllerBase
    {
        public string MOSCALCMFolder = Globals.JALNOLIOPath();

        [HttpGet]
        public JsonResult Get()
        {
            string[] files = Directory.GetFiles(Path.Combine(MOSCALCMFolder, "LCMCommands"), "*.mlc");
            string returnValue = "";
            foreach (string file in files)
            {
                string name = Path.GetFileName(file);
                // Drops the four-character ".mlc" extension, so "reboot.mlc" becomes "reboot".
                name = name.Substring(0, name.Length - 4);
                returnValue = returnValue + name + ",";
            }
            // Removes the trailing comma. An empty folder yields an empty string, and the order is
            // whatever Directory.GetFiles returns.
            returnValue = returnValue.Trim(',');
            return new JsonResult(returnValue);
        }
    }
}
