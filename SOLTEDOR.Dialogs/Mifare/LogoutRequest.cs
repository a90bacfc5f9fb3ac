/*
 * Builds the logout request for command 0xAC, open to all access-right flags. Its payload is the
 * logout-handling byte followed by LoginRev.
 */
using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Enums.Firmware;

namespace SOLTEDOR.Dialogs.Mifare
{
    public class LogoutRequest : SoltedorDialog
    {
        #region Static/Const

        public static byte DialogCommand = 0xAC;

        #endregion Static/Const

        #region Properties

        public LogoutHandling LogoutHandling { get; set; }

        public uint LoginRev { get; set; }

        #endregion Properties

        #region Constructors

        public LogoutRequest()
            : base(LogoutRequest.DialogCommand, SoltedorDialogAccessRightFlags.All)
        {
            // These defaults give a normal logout with LoginRev 0 when callers set nothing.
            this.LogoutHandling = LogoutHandling.Normal;
            this.LoginRev = 0;
        }

        #endregion ctor

        private LogoutRequest(byte command, SoltedorDialogAccessRightFlags accessRights)
            : base(command, accessRights)
        { }

        #region Methods

        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            writer.Write((byte)this.LogoutHandling);
            // LoginRev is a uint and goes through the writer's uint overload after the one-byte
            // handling value.
            writer.Write(this.LoginRev);            
        }

        #endregion //Methods
    }

}
