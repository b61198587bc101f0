// Stand-in for FlaUI (Windows UI automation). NuGet serves FlaUI.UIA3, and it builds here, but off
// Windows its UIA3Automation cannot be made (ole32.dll is missing). This holds only the members
// 004_kabucomRTD's ACGAccessToken calls. There is no Windows desktop to automate on this machine,
// so an element found by handle has no name and no descendants, and closing it does nothing.
using System;
using FlaUI.Core.AutomationElements;
using FlaUI.Core.Conditions;
using FlaUI.Core.Definitions;

namespace FlaUI.Core
{
    public abstract class AutomationBase : IDisposable
    {
        public AutomationElement FromHandle(IntPtr hwnd)
        {
            return new AutomationElement();
        }

        public void Dispose()
        {
        }
    }
}

namespace FlaUI.UIA3
{
    public class UIA3Automation : FlaUI.Core.AutomationBase
    {
    }
}

namespace FlaUI.Core.Definitions
{
    public enum ControlType
    {
        Edit,
    }
}

namespace FlaUI.Core.Conditions
{
    public class ConditionBase
    {
    }

    public class ConditionFactory
    {
        public ConditionBase ByControlType(ControlType controlType)
        {
            return new ConditionBase();
        }
    }
}

namespace FlaUI.Core.AutomationElements
{
    public class AutomationElement
    {
        public string Name { get; } = "";

        public AutomationElement FindFirstDescendant(Func<ConditionFactory, ConditionBase> conditionFunc)
        {
            return null;
        }

        public Window AsWindow()
        {
            return new Window();
        }

        public TextBox AsTextBox()
        {
            return new TextBox();
        }
    }

    public class Window : AutomationElement
    {
        public void Close()
        {
        }
    }

    public class TextBox : AutomationElement
    {
        public string Text { get; } = "";
    }
}
