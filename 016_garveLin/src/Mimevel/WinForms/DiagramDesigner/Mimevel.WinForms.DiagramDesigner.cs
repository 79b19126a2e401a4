/*
 * An ElementHost whose ScaleCore always hands the base a factor of one, so WinForms scaling leaves
 * the hosted content unscaled.
 */
using System.Windows.Forms.Integration;


namespace Mimevel.WinForms.DiagramDesigner

{
    public class MyElementHost : ElementHost
    {
        protected override void ScaleCore(float dx, float dy)
        {

            base.ScaleCore(1f, 1f);
        }
    }
}
