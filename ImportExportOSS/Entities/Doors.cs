namespace ImportExportOSS.Entities
{
    using System.Xml.Serialization;
    using System.Collections.Generic;
    using System;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class Doors
    {

        [System.Xml.Serialization.XmlElementAttribute("Door")]
        public List<Door> Door
        {
            get;
            set;
        }
    }

}
