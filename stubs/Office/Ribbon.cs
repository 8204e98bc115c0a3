// Stand-in for Office's ribbon, which cannot be had: it reads the add-in's ribbon XML, calls the
// callbacks the XML names on the add-in (by name, as Office does; loadImage once for each image name)
// and prints each control as the get-callbacks and images give it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace OfficeStandIn
{
    [AddInType("Microsoft.Office.Core.IRibbonControl")]
    public class RibbonControl
    {
        public RibbonControl(string id, object context) { Id = id; Context = context; }
        public string Id { get; }
        public dynamic Context { get; }
    }

    [AddInType("Microsoft.Office.Core.IRibbonUI")]
    public class Ribbon
    {
        readonly object addIn;
        readonly XElement customUI;
        readonly Func<object> context;
        readonly Dictionary<string, object> images = new Dictionary<string, object>();

        public Ribbon(object addIn, string ribbonId, string xml, Func<object> context)
        {
            this.addIn = addIn;
            this.context = context;
            customUI = XElement.Parse(xml);
            Console.WriteLine("ribbon {0}:", ribbonId);
            if (customUI.Attribute("onLoad") != null) Call(customUI.Attribute("onLoad").Value, this);
            if (customUI.Attribute("loadImage") != null)
                foreach (string image in Controls.Select(c => (string)c.Attribute("image")).Where(i => i != null).Distinct())
                    images[image] = Call(customUI.Attribute("loadImage").Value, image);
            Print();
        }

        /// <summary>The controls with ids of their own (gallery and drop-down items aside).</summary>
        public IEnumerable<XElement> Controls
        {
            get { return customUI.Descendants().Where(e => e.Attribute("id") != null && e.Name.LocalName != "item"); }
        }

        public void Invalidate() { Print(); }

        /// <summary>A control that the ribbon does not hold has nothing to redraw.</summary>
        public void InvalidateControl(string ControlID)
        {
            XElement control = Find(ControlID);
            if (control != null) Print(control);
        }

        public void Print()
        {
            foreach (XElement control in Controls) Print(control);
        }

        public bool Holds(string id) { return Find(id) != null; }

        XElement Find(string id) { return Controls.FirstOrDefault(e => (string)e.Attribute("id") == id); }

        RibbonControl Control(XElement control) { return Com.New<RibbonControl>((string)control.Attribute("id"), context()); }

        /// <summary>Calls the add-in's callback of that name, as Office does.</summary>
        object Call(string callback, params object[] arguments)
        {
            MethodInfo method = addIn.GetType().GetMethod(callback);
            if (method == null) throw new MissingMethodException(addIn.GetType().Name, callback);
            return method.Invoke(addIn, arguments);
        }

        /// <summary>A get-callback's answer for the control, else the XML's own attribute.</summary>
        object Get(XElement control, string callbackAttribute, string attribute, params object[] more)
        {
            if (control.Attribute(callbackAttribute) != null)
                return Call(control.Attribute(callbackAttribute).Value, new object[] { Control(control) }.Concat(more).ToArray());
            return (string)control.Attribute(attribute);
        }

        void Print(XElement control)
        {
            string line = "  " + control.Name.LocalName + " " + control.Attribute("id").Value + " \"" + Get(control, "getLabel", "label") + "\"";
            object tip = Get(control, "getScreentip", "screentip");
            if (tip != null) line += " tip \"" + tip + "\"";
            string loaded = (string)control.Attribute("image");
            object image = loaded != null ? images[loaded] : Get(control, "getImage", "imageMso");
            if (image != null) line += " image " + (loaded != null ? loaded + " " : "") + (image is System.Drawing.Image ? "picture " + ((System.Drawing.Image)image).Width + "x" + ((System.Drawing.Image)image).Height : image);
            if (control.Attribute("getPressed") != null) line += (bool)Get(control, "getPressed", null) ? " [x]" : " [ ]";
            if (control.Attribute("getText") != null) line += " text \"" + Get(control, "getText", null) + "\"";
            List<string> items = Items(control);
            if (items.Count > 0) line += " items: " + string.Join(", ", items);
            if (control.Attribute("getSelectedItemIndex") != null) line += " selected " + Get(control, "getSelectedItemIndex", null);
            Console.WriteLine(line);
        }

        List<string> Items(XElement control)
        {
            if (control.Attribute("getItemCount") != null)
            {
                int count = (int)Get(control, "getItemCount", null);
                return Enumerable.Range(0, count).Select(i => (string)Get(control, "getItemLabel", null, i)).ToList();
            }
            return control.Elements().Where(e => e.Name.LocalName == "item").Select(e => e.Attribute("id").Value + " " + e.Attribute("label").Value).ToList();
        }

        /// <summary>The user clicks a button.</summary>
        public void Click(string id)
        {
            XElement control = Find(id);
            Call(control.Attribute("onAction").Value, Control(control));
        }

        /// <summary>The user ticks or unticks a check box.</summary>
        public void Tick(string id, bool pressed)
        {
            XElement control = Find(id);
            Call(control.Attribute("onAction").Value, Control(control), pressed);
        }

        /// <summary>The user picks an item of a drop-down or gallery, by its id or its index.</summary>
        public void Pick(string id, string item)
        {
            XElement control = Find(id);
            List<XElement> items = control.Elements().Where(e => e.Name.LocalName == "item").ToList();
            int index;
            if (!int.TryParse(item, out index)) index = items.FindIndex(e => (string)e.Attribute("id") == item);
            if (index < 0) throw new ArgumentException(id + " has no item " + item);
            string itemId = index < items.Count ? (string)items[index].Attribute("id") : "item" + index;
            Call(control.Attribute("onAction").Value, Control(control), itemId, index);
        }

        /// <summary>The user types text into a combo box.</summary>
        public void Type(string id, string text)
        {
            XElement control = Find(id);
            Call(control.Attribute("onChange").Value, Control(control), text);
        }
    }
}
