/*
 * Keeps a set of device authorisation entries without duplicates and converts it to and from a
 * binary stream. FillFromByteData reads same-sized entries up to the end of the stream and passes
 * each one to Add. Add throws on an entry the set already holds, so duplicate data stops the read.
 * BuildByteData writes in the set's enumeration order, and the index and count methods follow that
 * same order.
 */
using System;
using System.Linq;

using System.Collections.Generic;

using SOLTEDOR.HelpFunctions.Tools.Binary;
using SOLTEDOR.Transponders.TransponderSOLTEDORFiles.SOLTEDORFileObjects;
using SOLTEDOR.Transponders.Helper;


namespace SOLTEDOR.Transponders.TransponderSOLTEDORFiles
{
    public class SOLTEDORObject_02_DeviceAuthorisationsFile : SoltedorBinaryBase
    {
        #region Vars

        /// <summary>
        /// Duplicates are judged by the entry type's Equals and GetHashCode.
        /// </summary>
        private HashSet<SOLTEDORObjectDeviceAuthorisation> SOLTEDORObjectDeviceAuthorisationStructs = new HashSet<SOLTEDORObjectDeviceAuthorisation>();


        #endregion

        #region Override


        public override void BuildByteData(SoltedorBinaryWriter writer)
        {
            foreach (SOLTEDORObjectDeviceAuthorisation DO in SOLTEDORObjectDeviceAuthorisationStructs)
            {
                DO.BuildByteData(writer);
            }
        }

        public override void FillFromByteData(SoltedorBinaryReader reader)
        {
            int arrayElementSize = 0;
            long baseStreamLength = reader.BaseStream.Length;
            long baseStreamPosition = reader.BaseStream.Position;

            SOLTEDORObjectDeviceAuthorisationStructs = new HashSet<SOLTEDORObjectDeviceAuthorisation>();
            // The first entry's byte size is the step, so the remaining length divided by it,
            // rounded up, gives the number of entries read.
            for (int loopCount = 0; loopCount < baseStreamLength - baseStreamPosition; loopCount += arrayElementSize)
            {
                SOLTEDORObjectDeviceAuthorisation deviceAuthorisationSructs = new SOLTEDORObjectDeviceAuthorisation();
                deviceAuthorisationSructs.FillFromByteData(reader);

                Add(deviceAuthorisationSructs);

                if (arrayElementSize == 0)
                {
                    arrayElementSize = (int)(reader.BaseStream.Position - baseStreamPosition);
                }
             }
        }

        #endregion


        #region Funtions


        public void Add(SOLTEDORObjectDeviceAuthorisation DeviceAuthorisationStructClass)
        {
            if (!SOLTEDORObjectDeviceAuthorisationStructs.Contains(DeviceAuthorisationStructClass))
            {
                SOLTEDORObjectDeviceAuthorisationStructs.Add(DeviceAuthorisationStructClass);
            }
            else
            {
                // When this throws during FillFromByteData, the set keeps the entries read before
                // the duplicate.
                throw new ArgumentException("This Device Authorisation is already on the list", "DeviceAuthorisationStructClass");
            }
        }

        public SOLTEDORObjectDeviceAuthorisation GetDeviceAuthorisationForIndex(int index)
        {
            // ElementAt walks the set's enumeration, so an index means a position in that order. A
            // negative index passes this check, and then ElementAt throws
            // ArgumentOutOfRangeException.
            if (SOLTEDORObjectDeviceAuthorisationStructs.Count > index)
            {
                return SOLTEDORObjectDeviceAuthorisationStructs.ElementAt(index);
            }
            else
            {
                return null;
            }
        }

        public byte[] GetDeviceAuthorisationListCount()
        {
            // The count is packed into two bytes by TransponderHelpers before it is returned.
            return TransponderHelpers.Create2ByteByteArrayFromInt(this.SOLTEDORObjectDeviceAuthorisationStructs.Count);
        }

        public int GetDeviceAuthorisationListCountAsInt()
        {
            return this.SOLTEDORObjectDeviceAuthorisationStructs.Count;
        }
         #endregion
    }
}
