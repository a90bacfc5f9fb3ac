/*
 * Drives a step-by-step setup of devices configured either over RF or over BLE. Each stage (plug
 * stick, select file, configure, add device, execution) has its own visibility property. The stage
 * is held in a private ConfigurationStep field. Each device's network settings are kept as an
 * RFNMConfiguration, which can be flattened to a comma-separated line. An external process is
 * started with a caller-supplied output handler. The class is disposable and can check whether the
 * current Windows user holds the Administrator role.
 */
using Caliburn.Micro;
using DrareRio.View;
using ExpressionBuilder;
using ExpressionBuilder.Logger;
using ExpressionBuilder.Repository;
using System.Timers;
using System;
using DrareRio.ExpressionBuilder.Entities.Export;
using DrareRio.Entities;
using DrareRio.Implementations;
using DrareRio.Util;
using System.Diagnostics;
using DrareRio.ExpressionBuilder.Implementations;
using DrareRio.BLE;
using ExpressionBuilder.Implementations;
using System.ComponentModel;
using System.Security.Principal;
using GarmeBex;
using System.Windows;

namespace DrareRio.ViewModel
{
    public class RFNMConfiguration
    {
        public string SerialNumber { get; set; }
        public string IpAddress { get; set; }
        public string Subnetmask { get; set; }
        public string Gateway { get; set; }
        public string ServerIp { get; set; }
        public string DHCP_Check { get; set; }
            
        /// <summary>
        /// Joins the six fields in declaration order, each followed by a comma, so the line ends
        /// with a trailing comma. For example, fields A, B, C, D, E and F give "A,B,C,D,E,F,". Null
        /// fields interpolate as empty text, so an all-null object gives ",,,,,,". DHCP_Check is a
        /// string here, while the view-model's DHCP_Check is a bool.
        /// </summary>
        public string CreateLine()
        {
            return $"{SerialNumber},{IpAddress},{Subnetmask},{Gateway},{ServerIp},{DHCP_Check},";
        }
    }

    public class ConfigureRFNMViewModel : Screen, IDisposable
    {
        /// <summary>
        /// Starts at PlugSoltedorStick, the first member of ConfigurationStep.
        /// </summary>
        private ConfigurationStep step = ConfigurationStep.PlugSoltedorStick;
        
        public ICollectionView DeviceConfigList { get; }

        public bool RFMode { get; set; }
        public string FileName { get; set; }
        public string SerialNumber { get; set; }
        public string IpAddress { get; set; }
        public string Subnetmask { get; set; }
        public string Gateway { get; set; }
        public string ServerIp { get; set; }
        public bool DHCP_Check { get; set; }
        public bool Static_Check { get; set; }
        public string Output { get; set; }
        public string ModifyButtonText { get; }
        public string ModifyTitleText { get; }
        public Visibility PlugSoltedorStick_Visibility { get; }
        public Visibility FileSelector_Visibility { get; }
        public Visibility Configuration_Visibility { get; }
        public Visibility AddDevice_Visibility { get; }
        public Visibility Execution_Visibility { get; }
        public Visibility RestartExecution_Visibility { get; }
        public Visibility StaticConfiguration_Visibility { get; }
        public Visibility MsgShowWakupCar_visibility { get; set; }
        public bool AutoDetectPopup_IsOpen { get; set; }

        public void RFConfiguration()
        {

        }
        public void BLEConfiguration()
        {

        }
        public void GetGateway()
        {

        }

        public void  GetSubnetmask()
        {

        }
        public void  GetServerIP()
        {

        }
        /// <summary>
        /// Takes the program file name and a handler for the process's output lines. The extra
        /// argument is optional and defaults to null.
        /// </summary>
        public void  InitSoltedorProcess(string  filename, DataReceivedEventHandler  outputDataReceived, string addArgument = null)
        {

        }
        public void  CancelAutoDetect()
        {

        }
        public void  AutoDetect()
        {

        }
        public void  LoadFile()
        {

        }
        public void ConfirmStickPlug()
        {

        }
        public void FileSelector_Next()
        {

        }
        public void Configure()
        {

        }
        public void AddDevice()
        {

        }

        public void Back()
        {

        }
        public async void Add()
        {

        }
        public void  ModifyDevice(RFNMConfiguration deviceconfig)
        {

        }
        public void  RemoveDevice(RFNMConfiguration deviceconfig)
        {

        }
        public void Finish()
        {

        }
        public void Stop()
        {
        }
        public  void RestartProcess()
        {

        }

        /// <summary>
        /// Follows the standard dispose pattern: the public call passes disposing true to the
        /// virtual overload, which subclasses can override to release their own resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(disposing: true);
        }
        protected virtual void Dispose(bool disposing)
        {
        }
        /// <summary>
        /// Builds a principal from the current Windows identity and tests membership in the
        /// built-in Administrators role. Under UAC, a process that is not elevated usually gets
        /// false, even for an administrator account.
        /// </summary>
        public static bool IsAdministrator()
        {
            WindowsIdentity wi = WindowsIdentity.GetCurrent();
            WindowsPrincipal wp = new WindowsPrincipal(wi);
            return wp.IsInRole(WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// Members are listed in the order the setup moves through, from plugging in the stick to
        /// execution.
        /// </summary>
        private enum ConfigurationStep
        {
            PlugSoltedorStick,
            FileSelector,
            Configuration,
            AddDevice,
            Execution
        }
    }
}
