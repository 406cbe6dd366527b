/*
 * Defines the data shapes for device records and for incoming requests, which group tasks,
 * authentication items and devices. The classes are plain property holders with no behavior.
 */
using Microsoft.Win32;
using System.Collections.Generic;

namespace JALNOLIO_LCM_Web.Models
{
    public class Devices
    {
        public int DeviceID { get; set; }
        public string? HostName { get; set; }
        public int Status { get; set; }
        public string? CommonName { get; set; }
        public string? SerialNumber { get; set; }
        public string? CommandFile { get; set; }
        public bool Auto { get; set; }
        /// <summary>
        /// These certificate and contact properties have no setter, and nothing in this class
        /// assigns them, so they stay null unless set some other way.
        /// </summary>
        public string? CertDateTLS { get; }
        public string? CertNameTLS { get; }
        public string? CertDate802 { get; }
        public string? CertName802 { get; }
        public string? LastContact { get; }
        public string? ActualCommand { get; set; }
        public string? CommandStatus { get; set; }
        public string? DeviceType { get; set; }
        public bool SetYesterday { get; set; }
        public bool ResetCommand { get; set; }
        public bool StartService { get; set; }
    }

    /// <summary>
    /// One requested task, naming its type, its identifier and the command file to run.
    /// </summary>
    public class TaskItem
    {
        public string? TaskType { get; set; }
        public string? TaskID { get; set; }
        public string? CommandFile { get; set; }
    }

    /// <summary>
    /// Carries the optional credentials for several authentication methods; each field may be null
    /// when unused.
    /// </summary>
    public class AuthenticationItem
    {
        public string? UserAuthUsername { get; set; }
        public string? UserAuthPass { get; set; }
        public string? SystemManagerID { get; set; }
        public string? SystemManagerPass { get; set; }
        public string? PasswordAuthPass { get; set; }
        public string? DomainAuthDomainame { get; set; }
        public string? DomainAuthUser { get; set; }
        public string? DomainAuthPass { get; set; }
    }

    public class Device
    {
        public string? HostName { get; set; }
        public string? CommonName { get; set; }
        public string? SerialNumber { get; set; }
    }

    public class IncomingRequest
    {
        /// <summary>
        /// Each list is null when the matching member is absent from the request.
        /// </summary>
        public List<TaskItem>? Task { get; set; }
        public List<AuthenticationItem>? Authentication { get; set; }
        public List<Device>? Devices { get; set; }
        public IncomingRequest() { }
    }

    /// <summary>
    /// Wraps a single command string.
    /// </summary>
    public class Service
    {
        public string? Command { get; set; }

    }
}
