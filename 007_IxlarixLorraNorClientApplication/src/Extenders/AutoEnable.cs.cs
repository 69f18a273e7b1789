/*
 * Windows Forms extender provider that gives components an AutoEnable property in the designer and
 * later switches their Enabled state together to match an application state. SetAutoEnable records
 * an EnableType for each component in a hashtable. Enable(EnableType) walks that table, decides on
 * or off for each entry, and passes the result to typed overloads that set Enabled on the matching
 * control kind.
 */
namespace Ixlarix.LorraNor.ClientApplication.Extenders
{
    using System;
    using System.ComponentModel;
    using System.Collections;
    using System.Windows.Forms;

    [ProvideProperty("AutoEnable", typeof(Component))]
    public class AutoEnable : Component, IExtenderProvider
    {
        /// <summary>
        /// Maps each component to its EnableType; a component that was never registered is absent
        /// and reads back as Always.
        /// </summary>
        private Hashtable _controls = new Hashtable();

        public void SetAutoEnable(Component pComponent, EnableType value)
        {
            // Setting the same component again overwrites its value instead of adding a duplicate
            // key.
            if (!_controls.Contains(pComponent))
                _controls.Add(pComponent, value);
            else
                _controls[pComponent] = value;
        }

        public EnableType GetAutoEnable(Component pComponent)
        {
            EnableType type = EnableType.Always;
            if (_controls.Contains(pComponent))
                type = (EnableType)_controls[pComponent];
            
            return type;            
        }
        
        public bool CanExtend(object pComponent)
        {
            return pComponent is Component;
        }

        /// <summary>
        /// Only components registered through SetAutoEnable are touched. An Always entry is enabled
        /// in every state, an exact match is enabled, and all other entries are disabled except the
        /// Online case below.
        /// </summary>
        public void Enable(EnableType type)
        {
            foreach(DictionaryEntry element in _controls)
            {
                EnableType actType = (EnableType)element.Value;
                Component item = element.Key as Component;
                if (actType == EnableType.Always)
                    Enable(item, true);
                else
                {
                    if (type == actType)
                        Enable(item, true);
                    else
                    {
                        // Online items stay enabled in each of these connected states: with type
                        // InMatch an Online button is on while an InChannel button is off.
                        if ((actType == EnableType.Online) &&
                            ((type == EnableType.Online) || (type == EnableType.InChannel) || 
                             (type == EnableType.InMatch) || (type == EnableType.MatchCompleted) ||
                             (type == EnableType.MatchSelected) || (type == EnableType.UserSelected)))
                            Enable(item, true);
                        else
                            Enable(item, false);
                    }
                }
            }
        }

        void Enable(Component item, bool value)
        {
            // A component of any kind not tested here keeps its current Enabled state.
            if (item is ToolBarButton)
                Enable((ToolBarButton)item, value);
            else if (item is ToolStripButton)
                Enable((ToolStripButton)item, value);
            else if (item is ToolStripMenuItem)
                Enable((ToolStripMenuItem)item, value);
            else if (item is MenuItem)
                Enable((MenuItem)item, value);
            else if (item is Button)
                Enable((Button)item, value);
        }

        void Enable(ToolBarButton item, bool value)
        {
            item.Enabled = value;
        }

        void Enable(ToolStripButton item, bool value)
        {
            item.Enabled = value;
        }

        void Enable(ToolStripMenuItem item, bool value)
        {   
            item.Enabled = value;
        }

        void Enable(MenuItem item, bool value)
        {
            item.Enabled = value;
        }

        void Enable(Button item, bool value)
        {
            item.Enabled = value;
        }
    }
}
