// Stand-in for the HandyControl package: only the members SiMon uses.
// Values of FirstExecuteScrollTransitionMode in 010 SimonDiagramOptions.xaml (SecondTransitionMode="Move", SecondTransitionType="CircleEase").
namespace HandyControl.Data
{
    public enum ScrollTransitionMode
    {
        Move
    }

    public enum EasingType
    {
        CircleEase
    }
}
