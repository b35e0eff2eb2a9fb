/*
 * Reply object that getOutputErrortoString serializes to JSON for the browser. The public
 * listErrors property is what Json.NET writes; the private backing field is not serialized. Adding
 * or replacing errors forces success to false.
 */
using System.Collections.Generic;

namespace SyveTo.Browser.Extension.Output
{
    class OutputParameter
    {
        private IList<ErrorParameter> int_lista_Erros = new List<ErrorParameter>();

        public string command { get; set; }

        public long tabCode { get; set; }

        public bool success { get; set; }

        public string pnde_response { get; set; }

        public string pnde_version { get; set; }

        /// <summary>
        /// Sets success false before adding the item, so a caller must not set success true
        /// afterwards if errors should win.
        /// </summary>
        public virtual void addErrorItem(ErrorParameter errorItem)
        {
            // The listErrors setter can store null, so the list is recreated here before Add.
            if (this.int_lista_Erros == null)
            {
                this.int_lista_Erros = new List<ErrorParameter>();
            }
            this.success = false;
            this.int_lista_Erros.Add(errorItem);
        }

        public virtual System.Collections.Generic.IList<ErrorParameter> listErrors
        {
            get { return this.int_lista_Erros; }
            // Any assignment, even an empty list, marks the reply as failed.
            set {
                this.success = false;
                this.int_lista_Erros = value;
            }
        }

        public OutputParameter()
        {
        }
    }
}
