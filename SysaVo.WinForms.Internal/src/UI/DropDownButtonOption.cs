/*
 * Holds one choice for a drop-down image button: an image, a caption and an associated value, each
 * freely settable and possibly null.
 */
namespace SysaVo.WinForms.Internal.UI {
    using System.Drawing;
    
    public class DropDownButtonOption {
        
        private Image m_Image;
        
        private string m_Text;
        
        private object m_Value;
        
        public Image Image {
            get {
                return this.m_Image;
            }
            set {
                this.m_Image = value;
            }
        }
        
        public string Text {
            get {
                return this.m_Text;
            }
            set {
                this.m_Text = value;
            }
        }
        
        /// <summary>
        /// DropDownImageButton matches this against SelectedValue by reference, then by Equals; a
        /// null value is never matched.
        /// </summary>
        public object Value {
            get {
                return this.m_Value;
            }
            set {
                this.m_Value = value;
            }
        }
    }
}
