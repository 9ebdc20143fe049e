/*
 * Loads the add-in's WPF resource dictionary from the Resources.xaml packed in the AcMr assembly
 * on first access, then caches it in a static field.
 */
using System;
using System.Windows;

namespace Autodesk.AutoCAD.MacroRecorder
{
    class Module
    {
        static ResourceDictionary m_resourceDictionary;
        internal static ResourceDictionary Resources
        {
            get
            {
                // Nothing is loaded until the first read; every later read returns the same cached
                // dictionary.
                if (m_resourceDictionary == null)
                {
                    System.Uri resourceLocater =
                        new System.Uri("/AcMr;component/Resources/Resources.xaml",
                        System.UriKind.Relative);

                    m_resourceDictionary =
                        (ResourceDictionary)Application.LoadComponent(resourceLocater);
                }
                return m_resourceDictionary;
            }
        }
    }
}
