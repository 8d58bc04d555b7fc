using Godot;

public partial class DatabaseManager : Node
{
	// Called when the node enters the scene tree for the first time.
	public override void _Ready()
	{
	}
}
