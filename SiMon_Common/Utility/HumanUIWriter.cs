/*
 * Simulates human typing by passing a string's characters one at a time to the caller's setter.
 * Between characters it waits a random number of milliseconds, drawn from a range chosen by the
 * speed setting.
 */
namespace SiMon_Common.Utility;

public static
    class HumanUIWriter
{
    private static int GetTypingSpeed(HumanTypingSpeed speed)
    {
        double value = _Random.NextDouble();
        // Each range is a random fraction times a width plus a floor. For Medium, a draw of 0.5
        // gives 50 + 150 = 200 ms, and results span 150 to 249 ms.
        return speed switch
        {
            HumanTypingSpeed.Slow => (int)(value * 150) + 250,
            HumanTypingSpeed.Medium => (int)(value * 100) + 150,
            HumanTypingSpeed.Fast => (int)(value * 60) + 60,
            HumanTypingSpeed.ExtraFast => (int)(value * 20) + 30,
            HumanTypingSpeed.AlmostInstant => (int)(value * 15) + 10,
            HumanTypingSpeed.HyperDriveSpeed => (int)(value * 10) + 5,
            _ => 100,
        };
    }

    public static async Task
        WriteHumanCharacters(
            Action<char>
                setter,
            string
                content,
            HumanTypingSpeed
                speed = HumanTypingSpeed.Medium
    )
    {
        await Task.Run(
            async () =>
            {
                for(int i = 0; i < content.Length; i++)
                {
                    setter.Invoke(content[i]);
                    await Task.Delay(GetTypingSpeed(speed));
                }
            }
        );
    }
    
    private static readonly Random _Random = new();
}
